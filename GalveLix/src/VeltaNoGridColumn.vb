' Lays out, draws and handles input for one column of a grid of query rows inside a tree view.
' Position and size are computed lazily: Left chains through the previous column's Right, Top and
' Height come from the highest and lowest cells across the query's columns, and Width is clamped
' to a minimum. Each result is cached behind a flag until ResetPositions clears it. Column order
' lives in each column's Index, which the move commands swap between neighbours before the display
' is reset and the layout saved into the query. Ribbon and context-menu commands arrive as
' function-call strings and run between an initialise call and a close call.
Imports System.Drawing.Drawing2D
Imports ElviNo.VeltaNoObject
Imports ElviNo.VeltaNoInterfaces
Imports System.Math
Imports ElviNo.VeltaNoCommonControlTools
Imports ElviNo.VeltaNoSetting
Imports ElviNo.VeltaNoTerminal
Imports ElviNo.VeltaNoRibbonItem
Imports ElviNo.VeltaNoMenuAndRibbonTemplate
Imports ElviNo.VeltaNoSession


''' <summary>
''' One grid column, bound to one or more executed queries and to the cells it holds. It serves as a
''' selectable tree-view item and as a caller for ribbon and context-menu commands.
''' </summary>
Public Class VeltaNoGridColumn
    Implements IVeltaNoTreeViewItem, IVeltaNoMenuCaller

    ''' <summary>
    ''' These strings are both the function-call keys built in GetRibbonTemplate and the values
    ''' ExecuteFunctionCall matches on. Changing one changes both sides of that match.
    ''' </summary>
    Private Const cstMoveColumnLeft As String = "Move Column Left"
    Private Const cstMoveColumnRight As String = "Move Column Right"
    Private Const cstHideOrShowColumn As String = "Hide Column"
    Private Const cstShowHiddenColumns As String = "Show hidden columns"

#Region "Properties"

#Region "Left property"
    ''' <summary>
    ''' The column has no source object of its own. It reports whatever object sits behind the
    ''' parent query's parent row, and Nothing when there is no query or no parent row.
    ''' </summary>
    ReadOnly Property SourceVeltaNoObject As VeltaNoObject Implements IVeltaNoUIItem.SourceVeltaNoObject
        Get
            If ParentQuery IsNot Nothing Then
                If ParentQuery.ParentRow IsNot Nothing Then
                    Return ParentQuery.ParentRow.SourceVeltaNoObject
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The flag and value pair caches Left until ResetPositions clears the flag.
    ''' FreezeCalculatedPositions can set the flag without computing anything, which makes the
    ''' getter return the stored value, zero by default.
    ''' </summary>
    Private _LeftCalculated As Boolean = False
    Private _CalculatedLeft As Integer
    Public ReadOnly Property Left As Integer Implements IVeltaNoTreeViewItem.Left
        Get
            Dim LeftValue As Integer

            If ParentQuery Is Nothing Then Return 0

            If _LeftCalculated = True Then Return _CalculatedLeft

            ' Column 0 starts where the row headers end. Every other column starts at the previous
            ' column's Right, so Left recurses down to column 0. Example: row headers end at 100
            ' and column 0 is 80 wide, so column 1 gets Left 180. If no column holds Index - 1,
            ' LeftValue stays 0.
            If Index = 0 Then
                LeftValue = OwnerTreeView.FarthestRowHeaderRight

            Else
                Dim PreviousColumn As VeltaNoGridColumn = ParentQuery.GetColumnByIndex(Index - 1)

                If PreviousColumn IsNot Nothing Then LeftValue = ParentQuery.GetColumnByIndex(Index - 1).Right

            End If

            _CalculatedLeft = LeftValue
            _LeftCalculated = True
            Return LeftValue

        End Get
    End Property

    ''' <summary>
    ''' Right is derived on each read from the cached Left and Width, so it needs no reset of its
    ''' own.
    ''' </summary>
    ReadOnly Property Right As Integer Implements IVeltaNoTreeViewItem.Right
        Get
            Return Left + Width
        End Get
    End Property

#End Region

#Region "Top property"

    ''' <summary>
    ''' The same cache pattern as Left. It is cleared by ResetPositions and locked by
    ''' FreezeCalculatedPositions.
    ''' </summary>
    Private _TopCalculated As Boolean = False
    Private _CalculatedTop As Integer
    Public ReadOnly Property Top As Integer Implements IVeltaNoTreeViewItem.Top
        Get
            Dim TopValue As Integer

            If ParentQuery Is Nothing Then Return 0


            If _TopCalculated Then Return _CalculatedTop

            ' With no rows the stored _Top is used. Otherwise the column starts at the topmost
            ' cell found by GetHighestCell, falling back to the first row's Top when no cell is
            ' found.
            If ParentQuery.Rows.Count = 0 Then
                TopValue = _Top
            Else
                Dim HighestCell As VeltaNoGridCell = GetHighestCell()
                If HighestCell IsNot Nothing Then
                    TopValue = GetHighestCell.Top

                Else
                    TopValue = ParentQuery.Rows(0).Top

                End If

            End If

            _CalculatedTop = TopValue
            _TopCalculated = True

            Return TopValue
        End Get
    End Property

#End Region

#Region "Height property"
    Private _Top As Integer

    ''' <summary>
    ''' The value -1 marks the height as not yet derived. The first read sets it to 20 when the
    ''' reference text height is below 16, and to text height + 4 otherwise: 18 gives 22, 12 gives
    ''' 20. Once set, it is never derived again.
    ''' </summary>
    Private _HeaderHeight As Integer = -1
    Public Property HeaderHeight As Integer
        Get
            If _HeaderHeight < 0 Then
                If Me.ParentQuery.ParentTreeView.ReferenceTextHeight < 16 Then
                    _HeaderHeight = 20
                Else
                    _HeaderHeight = Me.ParentQuery.ParentTreeView.ReferenceTextHeight + 4
                End If
            End If
            Return _HeaderHeight
        End Get
        Set(value As Integer)
            _HeaderHeight = value

        End Set
    End Property

    Private _HeightCalculated As Boolean = False
    Private _CalculatedHeight As Integer
    Property Height As Integer Implements IVeltaNoTreeViewItem.Height
        Get
            Dim FinalHeight As Integer = 0

            If ParentQuery Is Nothing Then Return 0

            ' Without rows the height is 0, and this result is not cached.
            If _HeightCalculated Then Return _CalculatedHeight


            If Me.ParentQuery.Rows.Count = 0 Then
                Return 0
            End If


            ' With cells, the height spans from the highest to the lowest cell. GetLowestCell
            ' always scans every column of the query, so columns in the same query share one
            ' bottom edge. Without cells, the height runs from Top to the bottom of the last row.
            Select Case Cells.Count
                Case Is > 0
                    FinalHeight = GetLowestCell.Bottom - GetHighestCell.Top

                Case Else
                    FinalHeight = ParentQuery.Rows(ParentQuery.Rows.Count - 1).Bottom - Top
            End Select

            _CalculatedHeight = FinalHeight
            _HeightCalculated = True
            Return FinalHeight

        End Get
        Set(value As Integer)

        End Set
    End Property


    ''' <summary>
    ''' Bottom is derived on each read, so it follows the cached Top and Height.
    ''' </summary>
    ReadOnly Property Bottom As Integer Implements IVeltaNoTreeViewItem.Bottom
        Get
            Return Top + Height
        End Get
    End Property

#End Region

#Region "Width property"
    ''' <summary>
    ''' The explicitly held tree view wins. Otherwise the parent query's tree view is used, which
    ''' throws when ParentQuery is Nothing.
    ''' </summary>
    Public ReadOnly Property OwnerTreeView As VeltaNoTreeView
        Get
            If _OwnerTreeView IsNot Nothing Then
                Return _OwnerTreeView
            Else
                Return ParentQuery.ParentTreeView
            End If
        End Get
    End Property


    Private _WidthCalculated As Boolean = False
    Private _CalculatedWidth As Integer
    Private _OwnerTreeView As VeltaNoTreeView
    ''' <summary>
    ''' In GridRow display the minimum is the header text width + 35, but never less than the tree
    ''' view's minimum. Example: text 70 wide with a tree minimum of 60 gives 105. Other display
    ''' types use the tree minimum alone. Any exception while computing yields 200.
    ''' </summary>
    Public Overridable ReadOnly Property MinimumColumnWidth As Integer


        Get
            Try
                If ParentQuery Is Nothing Then
                    Return 0
                Else


                    Select Case ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                        Case Is = True

                            If HeaderTextSize.Width + 35 > OwnerTreeView.MinimumColumnWidth Then
                                Return HeaderTextSize.Width + 35
                            Else
                                Return OwnerTreeView.MinimumColumnWidth
                            End If


                        Case Else
                            Return OwnerTreeView.MinimumColumnWidth
                    End Select
                End If
            Catch ex As Exception
                Return 200

            End Try

        End Get

    End Property

    Protected _Width As Integer
    Public Overridable Property Width As Integer Implements IVeltaNoTreeViewItem.Width
        Get
            ' The getter returns 0 without a query and 0 when the column is hidden while hidden
            ' columns are not shown. Otherwise the stored width is raised to MinimumColumnWidth if
            ' it is smaller. The result is cached like Left.
            If ParentQuery Is Nothing Then Return 0


            If _WidthCalculated Then Return _CalculatedWidth

            Dim FinalWidth As Integer = _Width
            If Hidden = True And ParentQuery.ShowHiddenColumns = False Then
                FinalWidth = 0

            Else

                ' When this column is the query's associated child column, the stored width is
                ' overwritten on each uncached read with the widest sub-row + 15. A width set by
                ' hand does not survive for that column.
                If ParentQuery.AssociatedChildColumn Is Me Then
                    _Width = ParentQuery.GetLargestSubRowWidthForColumn + 15
                End If

                If _Width < MinimumColumnWidth Then
                    FinalWidth = MinimumColumnWidth

                Else
                    FinalWidth = _Width

                End If
            End If
            _CalculatedWidth = FinalWidth
            _WidthCalculated = True
            Return FinalWidth

        End Get
        Set(value As Integer)
            ' The width can only grow, and smaller values are ignored. Delta is taken against the
            ' effective Width before _Width changes, so it measures the visible growth. The flag
            ' is cleared last so the next read recomputes with the new value.
            If value > _Width Then
                OwnerTreeView.ResetPositions()
                Dim Delta As Integer = value - Width
                Me.UpdateFurtherColumnPositions(Delta)
                _Width = value
                _WidthCalculated = False

            End If

        End Set
    End Property

#End Region

    ''' <summary>
    ''' The cache holds the chosen query until ResetPositions clears it. The getter walks the
    ''' queries in insertion order, keeps the last active one it meets, and stops at the first
    ''' active one that has rows. With no active query it returns Nothing, and many members then
    ''' return 0 or throw.
    ''' </summary>
    Private _CashedParentQuery As VeltaNoGridRowExecutedQuery = Nothing
    Property ParentQuery As VeltaNoGridRowExecutedQuery
        Get
            If _CashedParentQuery Is Nothing Then
                For Each Query As VeltaNoGridRowExecutedQuery In _ParentQueries

                    If Query.IsActive Then
                        _CashedParentQuery = Query
                        If Query.Rows.Count > 0 Then
                            _CashedParentQuery = Query
                            Exit For
                        End If
                    End If

                Next
            End If

            Return _CashedParentQuery

        End Get
        Set(value As VeltaNoGridRowExecutedQuery)
            ' Setting adds a query to the candidates without replacing the cached choice, and
            ' duplicates are ignored.
            If _ParentQueries.Contains(value) = False Then
                _ParentQueries.Add(value)
            End If

        End Set
    End Property


    Private _ParentQueries As New List(Of VeltaNoGridRowExecutedQuery)
    Private _Index As Integer
    Private _Name As String
    ''' <summary>
    ''' Each column creates its own default header font.
    ''' </summary>
    Private _HeaderFont As Font = New Font("Arial", 9, FontStyle.Bold)
    Private _HeaderText As String = ""
    Private _HeaderArea As Rectangle = Nothing
    Private _CellTextAlign As ContentAlignment

    Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property


    ReadOnly Property Name As String
        Get
            Return _Name
        End Get

    End Property

    Property HeaderFont As Font
        Get
            Return _HeaderFont
        End Get
        Set(value As Font)
            _HeaderFont = value
        End Set
    End Property

    ''' <summary>
    ''' A blank header falls back to Name. Otherwise the stored text goes through
    ''' SharedProcessQueriesForValue against the source object. If that reports "#ERROR: No Such
    ''' Query", the header also falls back to Name.
    ''' </summary>
    Overridable Property HeaderText As String
        Get


            If _HeaderText.Trim = "" Then Return Name

            Dim Buffer As String = ""
            SharedProcessQueriesForValue(SourceVeltaNoObject, _HeaderText, Buffer, False)

            If Buffer = "#ERROR: No Such Query" Then Return Name

            Return Buffer
        End Get
        Set(value As String)
            ' Assigning the same text returns early, so nothing is re-measured. The new text is
            ' measured through the getter, so the measured size matches the displayed, resolved
            ' text.
            If _HeaderText = value Then Exit Property
            _HeaderText = value
            _HeaderTextSize = TextRenderer.MeasureText(HeaderText, HeaderFont)

            ' The header may widen the column but never narrows it. Example: text 90 wide with an
            ' offset of 10 asks for 130, and the Width setter applies it only if it exceeds the
            ' stored width.
            Dim Width As Integer = HeaderTextSize.Width + 30

            If Width + OwnerTreeView.ColumnWidthOffSet > Me.Width Then
                Me.Width = Width + OwnerTreeView.ColumnWidthOffSet
            End If

            Dim Height As Integer = HeaderTextSize.Height + 5

            ' Header height likewise only grows, to the text height + 5.
            If HeaderHeight < Height Then
                HeaderHeight = Height
            End If

        End Set
    End Property


    ''' <summary>
    ''' The header sits directly above the column body: Y is Top minus the tree view's column header
    ''' height. The tree view's height is used here, not this column's HeaderHeight.
    ''' </summary>
    ReadOnly Property HeaderArea As Rectangle
        Get

            Dim XValue As Integer

            XValue = Left

            _HeaderArea.X = XValue
            _HeaderArea.Y = Top - OwnerTreeView.ColumnHeaderHeight
            _HeaderArea.Width = Width

            ' A sub-column, one with an associated parent column, gets a zero-height header when
            ' its source query turns sub-column headers off. That also removes its hit area and
            ' sort icon area.
            If ParentQuery.AssociatedParentColumn IsNot Nothing AndAlso ParentQuery.SourceQuery.ShowSubColumnHeaders = False Then
                _HeaderArea.Height = 0

            Else
                _HeaderArea.Height = OwnerTreeView.ColumnHeaderHeight

            End If

            Return _HeaderArea
        End Get

    End Property

    ReadOnly Property HeaderTextAlign As ContentAlignment
        Get
            Select Case ParentQuery.RowDisplayType
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow

                    Return ContentAlignment.MiddleCenter

                Case Else

                    Return ContentAlignment.MiddleLeft
            End Select

        End Get
    End Property


    Public Property CellTextAlign As ContentAlignment
        Get
            ' ContentAlignment has no member with value 0, so 0 means not set, and the tree view's
            ' alignment is used instead.
            If _CellTextAlign = 0 Then Return OwnerTreeView.CellTextAlign

            Return _CellTextAlign
        End Get
        Set(value As ContentAlignment)
            _CellTextAlign = value
        End Set
    End Property


    ''' <summary>
    ''' Selection state lives in the view's UI selection list, not in this object. Without a view
    ''' the column reads as unselected.
    ''' </summary>
    Public Property Selected As Boolean Implements IVeltaNoUIItem.Selected

        Get
            Dim IsSelected As Boolean = False

            If GetView Is Nothing Then
                Return False
            End If

            If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Me) = True Then IsSelected = True

            Return IsSelected

        End Get
        Set(value As Boolean)

            ' Setting true adds the column to the form's selection. Setting false does not remove
            ' it; it only asks the UI to make sure something remains selected.
            If value = True Then
                OwnerTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.AddToSelectedItems(Me, False, False, False)

            Else
                GetView.ParentVeltaNoUI.EnsureAnObjectIsSelected()
            End If

        End Set
    End Property

    Public ReadOnly Property GraphicsOwnerControl As Control Implements IVeltaNoUIItem.GraphicsOwnerControl
        Get
            Return Me.OwnerTreeView
        End Get

    End Property

    ''' <summary>
    ''' A column counts as indirectly selected when any other selected item shares its source
    ''' object. Setting the property has no effect.
    ''' </summary>
    Property SelectedIndirect As Boolean Implements IVeltaNoUIItem.SelectedIndirect
        Get
            If GetView Is Nothing Then
                Return False
            End If
            For Each GridItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                If GridItem IsNot Me And GridItem.SourceVeltaNoObject Is SourceVeltaNoObject Then
                    Return True
                End If

            Next

            Return False

        End Get
        Set(value As Boolean)


        End Set
    End Property

    Private _SelectedBackColor As Color = Color.DarkGray
    Property SelectedBackColor As Color Implements IVeltaNoTreeViewItem.SelectedBackColor
        Get
            Return _SelectedBackColor
        End Get
        Set(value As Color)
            _SelectedBackColor = value

        End Set
    End Property

    Private _MouseOver As Boolean
    Property MouseOver As Boolean Implements IVeltaNoUIItem.MouseOver
        Get
            Return _MouseOver
        End Get
        Set(value As Boolean)
            _MouseOver = value
        End Set
    End Property

    Private _IndirectMouseOver As Boolean
    Property IndirectMouseOver As Boolean Implements IVeltaNoUIItem.IndirectMouseOver
        Get
            Return _IndirectMouseOver
        End Get
        Set(value As Boolean)
            ' The view is invalidated only on a real change, so repeated hover updates do not
            ' repaint.
            If value = _IndirectMouseOver Then
                Exit Property
            End If

            _IndirectMouseOver = value
            GetView.Invalidate()
        End Set
    End Property


    Private _MouseOverBackColor As Color = Color.LightGray
    Property MouseOverBackColor As Color Implements IVeltaNoTreeViewItem.MouseOverBackColor
        Get
            Return _MouseOverBackColor
        End Get
        Set(value As Color)
            _MouseOverBackColor = value
        End Set
    End Property


    Private _ForeColor As Color
    Public Property ForeColor As Color
        Get

            ' An unset Color compares equal to Nothing, and the tree view's fore color is then
            ' used.
            If _ForeColor = Nothing Then
                Return ParentQuery.ParentTreeView.ForeColor
            Else
                Return _ForeColor
            End If
        End Get
        Set(value As Color)
            _ForeColor = value
        End Set
    End Property

    Private _HeaderTextSize As Size = Nothing
    Public Property HeaderTextSize As Size
        Get
            Return _HeaderTextSize
        End Get
        Set(value As Size)
            _HeaderTextSize = value

        End Set
    End Property

#Region "Cells, UnorderedCells and ordered cells, and matrix"

    ''' <summary>
    ''' _Cells keeps insertion order. _OrderedCells is the row-sorted copy served by Cells and
    ''' rebuilt on demand.
    ''' </summary>
    Protected _Cells As New List(Of VeltaNoGridCell)
    Protected _OrderedCells As List(Of VeltaNoGridCell)

    Public ReadOnly Property UnorderedCells As List(Of VeltaNoGridCell)
        Get
            Return _Cells
        End Get
    End Property

    Public Overridable ReadOnly Property Cells As List(Of VeltaNoGridCell)
        Get

            ' The copy is rebuilt when missing or when its count differs from _Cells, so adding or
            ' removing a cell is noticed without an explicit reset. Cells absent from
            ' CellsByRowIndex are left out, and the counts then keep differing, so the copy is
            ' rebuilt on every read. A duplicate row index makes SortedList.Add throw, and the
            ' unordered list is returned instead.
            If _OrderedCells Is Nothing OrElse _Cells.Count <> _OrderedCells.Count Then
                Try
                    _OrderedCells = New List(Of VeltaNoGridCell)

                    Dim OrderedCells As New SortedList(Of Integer, VeltaNoGridCell)
                    For Each cell In _Cells
                        If ParentQuery.CellsByRowIndex.ContainsKey(cell) Then
                            OrderedCells.Add(ParentQuery.CellsByRowIndex(cell), cell)
                        End If

                    Next


                    For Each Cell In OrderedCells
                        _OrderedCells.Add(Cell.Value)
                    Next

                Catch ex As Exception
                    Return _Cells
                End Try

            End If

            Return _OrderedCells

        End Get
    End Property


#End Region


    Public ReadOnly Property ItemRegion As Region Implements IVeltaNoTreeViewItem.ItemRegion
        Get
            Return GetGridItemRegion(Me.HeaderArea)

        End Get
    End Property

    ReadOnly Property SelectableArea As Rectangle Implements IVeltaNoTreeViewItem.SelectableArea
        Get
            Return HeaderArea
        End Get
    End Property

    ''' <summary>
    ''' The highlight covers header and body together. Example: header top 40, header height 22 and
    ''' column height 300 give a rectangle from Y 40 that is 322 tall.
    ''' </summary>
    Public ReadOnly Property HighlightedArea As Rectangle Implements IVeltaNoTreeViewItem.HighlightedArea
        Get
            Dim Area As Rectangle
            Area.X = Left
            Area.Y = HeaderArea.Top
            Area.Width = Width
            Area.Height = Height + HeaderArea.Height

            Return Area

        End Get
    End Property

    ReadOnly Property DisplayedArea As Rectangle
        Get
            Dim Area As Rectangle
            Area.X = Left
            Area.Y = HeaderArea.Top
            Area.Width = Width
            Area.Height = Height + HeaderArea.Height

            Return Area

        End Get
    End Property

    ''' <summary>
    ''' The drag outline sits 2 pixels inside the body on each side and leaves the header out.
    ''' </summary>
    Private ReadOnly Property DraggedOverArea As Rectangle
        Get
            Dim Area As Rectangle
            Area.X = HeaderArea.Left + 2
            Area.Y = Top + 2
            Area.Width = Width - 4
            Area.Height = Height - 4
            Return Area
        End Get
    End Property

    ''' <summary>
    ''' The sort icon is an 8-pixel strip placed 10 pixels in from the header's right edge and inset
    ''' 4 pixels top and bottom. SubHitTest tests clicks against this same rectangle.
    ''' </summary>
    Protected Overridable ReadOnly Property SortIconArea As Rectangle

        Get
            Dim Area As Rectangle
            Area = Nothing

            Area.X = HeaderArea.Right - 10

            Area.Y = HeaderArea.Top + 4
            Area.Width = 8
            Area.Height = HeaderArea.Height - 8

            Return Area
        End Get
    End Property

    Public ReadOnly Property IsSortColumn As Boolean
        Get
            If ParentQuery.SortColumn Is Me Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property


    ''' <summary>
    ''' A 12-pixel strip at the header's left edge, inset 2 pixels.
    ''' </summary>
    Private ReadOnly Property HideIconArea As Rectangle
        Get
            Dim Area As Rectangle
            Area = Nothing

            Area.X = HeaderArea.Left + 2

            Area.Y = HeaderArea.Top + 2
            Area.Width = 12
            Area.Height = HeaderArea.Height - 4

            Return Area
        End Get
    End Property

    Private _Hidden As Boolean = False
    Public Property Hidden As Boolean
        Get


            Return _Hidden
        End Get
        Set(value As Boolean)
            ' Clearing the query's FarthestColumn on a real change lets the query find its
            ' farthest column again, now that this column's visibility differs.
            If value = Hidden Then Exit Property

            _Hidden = value

            If ParentQuery IsNot Nothing Then
                ParentQuery.FarthestColumn = Nothing
            End If


        End Set
    End Property

    Public ReadOnly Property GetView As IVeltaNoView Implements IVeltaNoUIItem.GetView
        Get


            Return Me.OwnerTreeView.GetView

        End Get
    End Property

#End Region

#Region "Find Back Color"

    Private ReadOnly Property BackColor(Optional MouseOver As Boolean = False) As Color
        Get
            ' The hover colour applies only when the tree view's mouse-over item is this column
            ' and the caller also asks for the hover look. Otherwise the tree view's header back
            ' colour is used.
            If CBool(Me.OwnerTreeView.MouseOverItem Is Me) And MouseOver = True Then
                Return Color.FromArgb(255, 195, 195, 195)

            Else
                Return OwnerTreeView.CellHeaderBackColor

            End If

        End Get
    End Property

#End Region

    Private _IsInclusive As Boolean
    Public Property IsInclusive As Boolean
        Get
            Return _IsInclusive
        End Get
        Set(value As Boolean)
            _IsInclusive = value
        End Set

    End Property

    ''' <summary>
    ''' True exactly when the runtime type is VeltaNoTerminalBridgeColumn or a type derived from it.
    ''' </summary>
    ReadOnly Property IsBridgeColum As Boolean
        Get
            If TryCast(Me, VeltaNoTerminalBridgeColumn) IsNot Nothing Then
                Return True
            Else
                Return False
            End If

        End Get

    End Property

#Region "Query props / Included Queries"

    Private _IncludedQueries As New List(Of VeltaNoGridRowExecutedQuery)
    ReadOnly Property IncludedQueries As List(Of VeltaNoGridRowExecutedQuery)
        Get
            Return _IncludedQueries

        End Get
    End Property

    ''' <summary>
    ''' The sort key comes from the first ordered cell only. A query cell yields its query text.
    ''' Otherwise the key is the column name, with a raw-value flag appended for text, date,
    ''' date-time and list values. No cells gives an empty key.
    ''' </summary>
    ReadOnly Property SortingQuery As String
        Get
            Select Case True
                Case Cells.Count = 0
                    Return ""

                Case Cells(0).IsQueryCell = True
                    Return Cells(0).QueryCell.Query

                Case Else
                    Dim Buffer As String = Name
                    If ShouldSortonRawValue() Then
                        Buffer &= "(ShowRawValue:" & cstVeltaNoTRUE & ")"

                    End If

                    Return Buffer
            End Select

        End Get

    End Property

#End Region

#Region "InducedParenthoodLevel property"

    ReadOnly Property InducedParenthoodLevel As Integer Implements IVeltaNoTreeViewItem.InducedParenthoodLevel
        Get
            Return 1

        End Get
    End Property

#End Region

#Region "New"

    ''' <summary>
    ''' Order matters here. The query is added to the candidate list first, so ParentQuery can
    ''' resolve it; it must report IsActive, or ParentQuery is Nothing and the lines below throw.
    ''' Next the farthest column is updated, then the column is registered under Name, then the
    ''' header is set.
    ''' </summary>
    Sub New(ParentQuery As VeltaNoGridRowExecutedQuery, Name As String, ColumnIndex As Integer, Optional HeaderText As String = "")
        _ParentQueries.Add(ParentQuery)
        _Name = Name

        _Index = ColumnIndex


        ' FarthestColumn is only compared once an earlier column exists. The very first column
        ' simply becomes the farthest.
        If Me.ParentQuery.LastCreatedColumn IsNot Nothing Then
            If Me.Index > Me.ParentQuery.FarthestColumn.Index Then Me.ParentQuery.FarthestColumn = Me
        Else
            Me.ParentQuery.FarthestColumn = Me
        End If

        Me.ParentQuery.Columns.Add(Name, Me)
        ' With an empty HeaderText the setter returns at once because the text is unchanged. The
        ' size is therefore measured on the next line regardless.
        Me.HeaderText = HeaderText
        _HeaderTextSize = TextRenderer.MeasureText(Me.HeaderText, HeaderFont)

        Me.ParentQuery.SetWidestTextColumn(Me)

    End Sub

#End Region


#Region "Draw functions"

    ''' <summary>
    ''' A half-transparent grey is laid over header and body, shifted up by the vertical scroll
    ''' offset. The cells are then redrawn in their selected look and the drag outline drawn on top.
    ''' </summary>
    Sub DrawSelected(GridGraphics As Graphics, BackColor As Color, Optional Delta As Point = Nothing) Implements IVeltaNoUIItem.DrawSelected
        Dim SelectionColor As Color = Color.FromArgb(128, 128, 128, 128)
        Dim FillBrush As New SolidBrush(SelectionColor)
        Dim HighlightArea As Rectangle = Nothing

        HighlightArea = Me.HighlightedArea
        HighlightArea.Y = HighlightArea.Y - ParentQuery.ParentTreeView.VerticalOffSet

        GridGraphics.FillRectangle(FillBrush, HighlightArea)
        FillBrush.Dispose()


        For Each Cell In Cells
            Cell.Draw(GridGraphics, True, False)

        Next

        DrawDraggedOver(GridGraphics)

    End Sub

    Sub Draw(GridGraphics As Graphics, Optional MouseOver As Boolean = False)
        If ParentQuery Is Nothing Then Exit Sub
        ' Drawing is skipped when the tree view reports that no display reset is due, and also for
        ' hidden columns while hidden columns are not shown.
        If ParentQuery.ParentTreeView.ShouldResetDisplay(True) = False Then
            Exit Sub
        End If
        If Hidden = True And ParentQuery.ShowHiddenColumns = False Then Exit Sub
        GridGraphics.SmoothingMode = SmoothingMode.AntiAlias

        ' The header is drawn first and borders and the sort icon over it. The hidden overlay
        ' comes last so it veils everything already drawn.
        DrawHeader(GridGraphics, MouseOver)
        DrawBorders(GridGraphics)
        DrawSortIcon(GridGraphics, MouseOver)

        If Hidden = True Then

            If ParentQuery.ShowHiddenColumns Then
                DrawHidden(GridGraphics)
            End If
        End If


    End Sub

    ''' <summary>
    ''' The body outline and an explicit bottom line are drawn in the grid line colour, then each
    ''' cell that belongs to a row draws its side borders. Every Y coordinate subtracts the vertical
    ''' scroll offset, as in the other draw methods.
    ''' </summary>
    Private Sub DrawBorders(GridGraphics As Graphics)
        Dim GridLineBrush As New SolidBrush(OwnerTreeView.GridLineColor)
        Dim BorderLinePen As New Pen(GridLineBrush, 1)

        Dim BorderX As Integer = Left
        Dim BorderY As Integer = Top - ParentQuery.ParentTreeView.VerticalOffSet
        GridGraphics.DrawRectangle(BorderLinePen, BorderX, BorderY, Width, Height)

        Dim Point1 As New Point(BorderX, Bottom - ParentQuery.ParentTreeView.VerticalOffSet)
        Dim Point2 As New Point(Right, Bottom - ParentQuery.ParentTreeView.VerticalOffSet)

        GridGraphics.DrawLine(BorderLinePen, Point1, Point2)



        For Each Cell As VeltaNoGridCell In Cells
            If Cell.ParentRow IsNot Nothing Then
                Cell.DrawSideBorders(GridGraphics)

            End If

        Next

        GridLineBrush.Dispose()
        BorderLinePen.Dispose()

    End Sub

    Private Sub DrawHeader(GridGraphics As Graphics, MouseOver As Boolean)
        ' The header fill uses default smoothing. Anti-aliasing is switched back on before the
        ' text is drawn.
        GridGraphics.SmoothingMode = SmoothingMode.Default
        Dim BackBrush As New SolidBrush(BackColor(MouseOver))

        Dim FillArea As Rectangle = Nothing

        FillArea = HeaderArea
        FillArea.Y = FillArea.Y - ParentQuery.ParentTreeView.VerticalOffSet
        GridGraphics.FillRectangle(BackBrush, FillArea)

        BackBrush.Dispose()

        GridGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim HeaderRectangle As Rectangle = Nothing

        HeaderRectangle = HeaderArea
        HeaderRectangle.Y = HeaderRectangle.Y - ParentQuery.ParentTreeView.VerticalOffSet
        DrawText(GridGraphics, HeaderText, HeaderFont, ForeColor, OwnerTreeView.CellHeaderBackColor, HeaderRectangle, HeaderTextSize, HeaderTextAlign)


        Dim GridLineBrush As New SolidBrush(OwnerTreeView.GridLineColor)
        Dim BorderLinePen As New Pen(GridLineBrush, 1)

        GridGraphics.DrawRectangle(BorderLinePen, HeaderRectangle)

        GridLineBrush.Dispose()
        BorderLinePen.Dispose()

    End Sub

    ''' <summary>
    ''' Blank text draws nothing. A zero height in TextSize makes the form measure the text. The
    ''' text is then placed inside TextArea by alignment, with 1 pixel of padding on the left or
    ''' right side.
    ''' </summary>
    Sub DrawText(GridGraphics As Graphics, TextValue As String, TextFont As Font, TextColor As Color, BackColor As Color, TextArea As Rectangle, TextSize As Size, TextAlignment As ContentAlignment)
        If TextValue.Trim = "" Then Exit Sub
        If TextSize.Height = Nothing Then TextSize = ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(TextValue, TextFont)

        Dim FinalArea As Rectangle = Nothing

        FinalArea.Height = TextSize.Height
        FinalArea.Width = TextSize.Width

        Select Case TextAlignment
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight

                FinalArea.Y = TextArea.Top


            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                ' The / operator yields a Double, which is rounded on assignment to the Integer
                ' field using banker's rounding. Example: area height 22 and text height 15 give
                ' 3.5, which rounds to 4.
                FinalArea.Y = TextArea.Top + ((TextArea.Height - TextSize.Height) / 2)

            Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                FinalArea.Y = TextArea.Top + (TextArea.Height - TextSize.Height)

        End Select

        Select Case TextAlignment
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                FinalArea.X = TextArea.Left + 1

            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                FinalArea.X = TextArea.Left + ((TextArea.Width - TextSize.Width) / 2)

            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                FinalArea.X = TextArea.Left + TextArea.Width - TextSize.Width - 1
        End Select

        Dim FontBrush As New SolidBrush(TextColor)

        ' The text is drawn at a point without clipping, so text wider than the area runs past its
        ' edges.
        GridGraphics.DrawString(TextValue, TextFont, FontBrush, FinalArea.X, FinalArea.Y)


        FontBrush.Dispose()

    End Sub

    ''' <summary>
    ''' No icon is drawn when the source query disallows sorting or for sub-columns. A column that
    ''' is not the sort column shows a pale ascending icon, or the full one on hover. The sort
    ''' column shows ascending or descending according to the query result.
    ''' </summary>
    Protected Overridable Sub DrawSortIcon(GridGraphics As Graphics, Optional MouseOver As Boolean = False)
        If ParentQuery.SourceQuery.AllowColumnSort = False Then Exit Sub
        If ParentQuery.AssociatedParentColumn IsNot Nothing Then Exit Sub
        Dim SortIcon As Image
        Dim FinalArea As Rectangle

        ' Select Case True with Case Is = picks the first case whose expression is True, so the
        ' not-sort-column case is tested before the direction.
        Select Case True
            Case Is = ParentQuery.SortColumn IsNot Me
                If MouseOver Then
                    SortIcon = VeltaNoForm.StandardModeUIIcons("SortAscending")
                Else

                    SortIcon = VeltaNoForm.StandardModeUIIcons("SortAscendingPale")

                End If

            Case Is = ParentQuery.QueryResult.SortAscending
                SortIcon = VeltaNoForm.StandardModeUIIcons("SortAscending")

            Case Else
                SortIcon = VeltaNoForm.StandardModeUIIcons("SortDescending")

        End Select

        FinalArea = Nothing

        FinalArea = SortIconArea
        FinalArea.Y = FinalArea.Y - ParentQuery.ParentTreeView.VerticalOffSet
        GridGraphics.DrawImage(SortIcon, FinalArea)


    End Sub

    Private Sub DrawHideIcon(GridGraphics As Graphics)
        GridGraphics.DrawImage(VeltaNoForm.UIIcons("HideIconPale"), HideIconArea)
    End Sub

    Sub DrawDraggedOver(GridGraphics As Graphics) Implements IVeltaNoTreeViewItem.DrawDraggedOver
        GridGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim FinalArea As Rectangle = Nothing

        FinalArea = DraggedOverArea
        FinalArea.Y = FinalArea.Y - ParentQuery.ParentTreeView.VerticalOffSet

        GridGraphics.DrawRectangle(OwnerTreeView.DragOverPen, FinalArea)


    End Sub

    ''' <summary>
    ''' The wash uses the tree view's background colour at half opacity and covers header and body,
    ''' so a hidden column that is being shown appears faded.
    ''' </summary>
    Private Sub DrawHidden(GridGraphics As Graphics)
        Dim HiddenColor As Color = Color.FromArgb(128, CInt(ParentQuery.ParentTreeView.BackColor.R), CInt(ParentQuery.ParentTreeView.BackColor.G), CInt(ParentQuery.ParentTreeView.BackColor.B))

        Dim FillBrush As New SolidBrush(HiddenColor)

        Dim FinalArea As Rectangle = Nothing

        FinalArea = DisplayedArea
        FinalArea.Y = FinalArea.Y - ParentQuery.ParentTreeView.VerticalOffSet
        GridGraphics.FillRectangle(FillBrush, FinalArea)
        FillBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Every cached value is cleared, including the chosen parent query and the ordered cells, so
    ''' the next reads recompute from the current rows and queries.
    ''' </summary>
    Overridable Sub ResetPositions() Implements IVeltaNoTreeViewItem.ResetPositions
        _LeftCalculated = False
        _TopCalculated = False
        _WidthCalculated = False
        _HeightCalculated = False
        _OrderedCells = Nothing
        _CashedParentQuery = Nothing

    End Sub

    ''' <summary>
    ''' This marks all four positions as computed without computing them. Values never read before
    ''' stay at their last stored value, zero by default.
    ''' </summary>
    Sub FreezeCalculatedPositions() Implements IVeltaNoTreeViewItem.FreezeCalculatedPositions
        _LeftCalculated = True
        _TopCalculated = True
        _WidthCalculated = True
        _HeightCalculated = True

    End Sub


    ''' <summary>
    ''' Each position is read first to force and cache its computation, and only then frozen.
    ''' Freezing first would lock in stale or zero values.
    ''' </summary>
    Private Sub CalculateArea()
        Dim RowLeft As Integer = Left
        Dim RowTop As Integer = Top
        Dim RowWidth As Integer = Width
        Dim RowHeight As Integer = Height

        FreezeCalculatedPositions()
    End Sub


#End Region

#Region "Add cell"

    ''' <summary>
    ''' Null and duplicate cells are ignored. The ordered copy is refreshed through the count check
    ''' in Cells.
    ''' </summary>
    Public Overridable Sub AddCellIfNeeded(Cell As VeltaNoGridCell)
        If Cell Is Nothing Then
            Exit Sub
        End If
        If _Cells.Contains(Cell) = False Then
            _Cells.Add(Cell)
        End If

    End Sub

    ''' <summary>
    ''' Removing the last cell removes the column itself from its query. The ordered copy is dropped
    ''' either way.
    ''' </summary>
    Sub RemoveCellIfNeeded(Cell As VeltaNoGridCell)
        If _Cells.Contains(Cell) Then
            _Cells.Remove(Cell)
            If _Cells.Count = 0 Then
                Remove()
            End If


            _OrderedCells = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The column is unregistered by Name and all candidate queries are forgotten. The cached
    ''' parent query stays until ResetPositions clears it.
    ''' </summary>
    Sub Remove() Implements IVeltaNoTreeViewItem.Remove
        If ParentQuery IsNot Nothing Then
            If ParentQuery.Columns.ContainsKey(Name) Then
                ParentQuery.Columns.Remove(Name)
            End If
        End If

        _ParentQueries.Clear()

    End Sub

#End Region

    ''' <summary>
    ''' Only the header area is hit-testable, and a hidden column only while hidden columns are
    ''' shown.
    ''' </summary>
    Function HitTest(MousePosition As Point, Optional SurfaceTest As Boolean = False) As IVeltaNoUIItem Implements IVeltaNoUIItem.HitTest
        If ParentQuery Is Nothing Then
            Return Nothing
        End If
        If Hidden = False Or ParentQuery.ShowHiddenColumns Then
            If ElviNo.VeltaNoCommonControlTools.HitTest(MousePosition, HeaderArea) Then Return Me

        End If

        Return Nothing


    End Function

    Sub SubHitTest(MousePosition As Point, MouseAction As MouseActions, MouseButton As MouseButtons) Implements IVeltaNoUIItem.SubHitTest
        Select Case MouseAction
            Case Is = MouseActions.MouseClick
                ' And evaluates both operands, so ParentQuery must be set even when the click
                ' misses the icon. A click on the icon with sorting allowed stamps the session's
                ' last call time and makes this the sort column. Any other click selects the
                ' column, and a right click also opens the form's contextual menu at the cursor.
                If ElviNo.VeltaNoCommonControlTools.HitTest(MousePosition, SortIconArea) And ParentQuery.SourceQuery.AllowColumnSort Then
                    ElviNo.VeltaNoSession.LastFunctionCallTime = Now
                    ParentQuery.SortColumn = Me

                Else
                    Me.Selected = True

                    If MouseButton = MouseButtons.Right Then
                        ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetContextualMenu.Show(Cursor.Position)
                    End If

                End If

        End Select


    End Sub

    Sub SetGridToolTip() Implements IVeltaNoTreeViewItem.SetGridToolTip


    End Sub


    ''' <summary>
    ''' Refreshing only drops the ordered copy, so the next Cells read re-sorts.
    ''' </summary>
    Public Overridable Sub Refresh(Optional Redraw As Boolean = True) Implements IVeltaNoUIItem.Refresh

        _OrderedCells = Nothing
    End Sub


#Region "Paste support"
    Public Function CanPasteOn(GridItemToPasteOn As IVeltaNoUIItem) As Boolean Implements IVeltaNoTreeViewItem.CanPasteOn

        Return True


    End Function

    ''' <summary>
    ''' Every column with a larger Index than this one is passed its current Left plus Delta. Only
    ''' columns to the right are shifted.
    ''' </summary>
    Private Sub UpdateFurtherColumnPositions(Delta As Integer)

        For Each Item As KeyValuePair(Of String, VeltaNoGridColumn) In ParentQuery.Columns
            Dim Column As VeltaNoGridColumn = Item.Value


            If Column.Index > Me.Index Then
                Column.SetColumnLeft(Column.Left + Delta)

            End If

        Next


    End Sub

    Sub SetColumnLeft(Value As Integer)




    End Sub

#End Region

#Region "ribbon And contextual menu"

    Sub CloseUserFunctionCall(FunctionCall As String, Optional ForceRefresh As Boolean = False) Implements IVeltaNoMenuCaller.CloseUserFunctionCall

        SharedCloseFunctionCall(FunctionCall, False)

    End Sub

    ''' <summary>
    ''' Each recognised command runs between InitialiseUserFunctionCall and CloseUserFunctionCall
    ''' with the same key. Unrecognised keys do nothing.
    ''' </summary>
    Sub ExecuteFunctionCall(RibbonItem As ElviNo.VeltaNoRibbonItem, Optional MultiItems As Boolean = False) Implements IVeltaNoMenuCaller.ExecuteFunctionCall

        Select Case RibbonItem.FunctionCall

            Case cstMoveColumnLeft
                InitialiseUserFunctionCall(cstMoveColumnLeft)
                MoveColumnLeft()
                CloseUserFunctionCall(cstMoveColumnLeft)

            Case cstMoveColumnRight
                InitialiseUserFunctionCall(cstMoveColumnRight)
                MoveColumnRight()
                CloseUserFunctionCall(RibbonItem.FunctionCall)

            Case cstHideOrShowColumn
                InitialiseUserFunctionCall(cstHideOrShowColumn)
                HideOrShowColumn(RibbonItem)
                CloseUserFunctionCall(RibbonItem.FunctionCall)

            Case cstShowHiddenColumns
                InitialiseUserFunctionCall(cstShowHiddenColumns)
                ShowHiddenColumns(RibbonItem)
                CloseUserFunctionCall(RibbonItem.FunctionCall)

            Case "Paste"
                InitialiseUserFunctionCall("Paste")
                Paste()
                CloseUserFunctionCall("Paste")

        End Select

    End Sub

    ''' <summary>
    ''' The given template is extended, or a new one created. Move and hide items go in the Home
    ''' tab's column section, at most two large items per column, and Paste goes in the Edit
    ''' section. The hide item and the show-hidden item are shown activated when the column is
    ''' hidden or the query shows hidden columns.
    ''' </summary>
    Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements IVeltaNoMenuCaller.GetRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If


        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim ColumnFunctionsSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Column functions", "")
        ColumnFunctionsSection.MaxLargeItemsPerColumn = 2

        Dim MoveLeftItem As VeltaNoRibbonItem = ColumnFunctionsSection.GetorCreateRibbonItem(MulipleCallersStatuses.SingleCaller, False, "MoveLeft", Sizes.Large, "Move column left", Me, cstMoveColumnLeft, True, False, Nothing, False, "")

        Dim MoveRightItem As VeltaNoRibbonItem = ColumnFunctionsSection.GetorCreateRibbonItem(MulipleCallersStatuses.SingleCaller, False, "MoveRight", Sizes.Large, "Move column right", Me, cstMoveColumnRight, True, False, Nothing, False, "")

        Dim HideColumnIcon As VeltaNoRibbonItem = ColumnFunctionsSection.GetorCreateRibbonItem(MulipleCallersStatuses.SingleCaller, False, "HideColumnIcon", Sizes.Large, "Hide column", Me, cstHideOrShowColumn, True, True, Nothing, False, "")

        If Hidden = True Then
            HideColumnIcon.Status = VeltaNoRibbonItem.Statuses.Activated
            HideColumnIcon.ItemText(True) = "show column"
        End If

        Dim ShowHiddenColumnsIcon As VeltaNoRibbonItem = ColumnFunctionsSection.GetorCreateRibbonItem(MulipleCallersStatuses.SingleCaller, True, "ShowHiddenColumnsIcon", Sizes.Large, cstShowHiddenColumns, Me, cstShowHiddenColumns, True, True, Nothing, False, "")
        If ParentQuery.ShowHiddenColumns = True Then
            ShowHiddenColumnsIcon.Status = VeltaNoRibbonItem.Statuses.Activated
        End If

        Dim EditSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Edit", "")
        Dim PasteCellItem As VeltaNoRibbonItem = EditSection.GetorCreateRibbonItem(MulipleCallersStatuses.SingleCaller, False, "PasteIcon", Sizes.Medium, "Paste", Me, "Paste", True, False, Nothing, False, "")


        Return UIMenuAndRibbonTemplate

    End Function

    Function InitialiseUserFunctionCall(FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoMenuCaller.InitialiseUserFunctionCall
        Return SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function

    ''' <summary>
    ''' The column swaps Index values with its left neighbour and keeps swapping while the neighbour
    ''' it passed is hidden, stopping at index 0. Example: A at 0, B hidden at 1, C at 2. Moving C
    ''' left swaps it with B, then with A, ending C 0, A 1, B 2. The lookup needs the indices to run
    ''' contiguously from 0.
    ''' </summary>
    Private Sub MoveColumnLeft()
        If Index <= 0 Then Exit Sub
        Dim PreviousColumn As VeltaNoGridColumn

        Do
            PreviousColumn = ParentQuery.GetColumnByIndex(Index - 1)

            PreviousColumn.Index += 1
            Index -= 1

        Loop While PreviousColumn.Hidden = True And Index > 0

        ' The display is reset and then the new order is saved into the query, so the layout
        ' persists.
        OwnerTreeView.ResetDisplay(False)

        ParentQuery.SaveCurrentGridDisplayInQuery()


    End Sub

    ''' <summary>
    ''' This mirrors MoveColumnLeft. Assigning the neighbour this column's old Index before the
    ''' increment completes the swap, and the loop skips hidden neighbours until the last index.
    ''' </summary>
    Private Sub MoveColumnRight()

        If Index >= ParentQuery.Columns.Count - 1 Then Exit Sub
        Dim NextColumn As VeltaNoGridColumn

        Do
            NextColumn = ParentQuery.GetColumnByIndex(Index + 1)

            NextColumn.Index = Index
            Index += 1
        Loop While NextColumn.Hidden = True And Index < ParentQuery.Columns.Count - 1

        OwnerTreeView.ResetDisplay(False)

        ParentQuery.SaveCurrentGridDisplayInQuery()

    End Sub

    ''' <summary>
    ''' Showing a column just clears Hidden and resets the toggle. Hiding first looks for another
    ''' visible column and refuses when none exists, so at least one column stays visible. When
    ''' hidden columns are not shown, that neighbour is selected so the selection does not rest on a
    ''' column that has disappeared.
    ''' </summary>
    Private Sub HideOrShowColumn(RibbonItem As VeltaNoRibbonItem)
        Dim Column As VeltaNoGridColumn
        If Hidden Then
            Hidden = False
            RibbonItem.Status = VeltaNoRibbonItem.Statuses.Deactivated

            RibbonItem.ItemText(True) = "Hide column"
        Else
            Column = GetNextVisibleColumn(Index)
            If Column Is Nothing Then
                MessageBox.Show("Can't hide last remaining displayed column.", "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If


            Hidden = True
            If Me.ParentQuery.ShowHiddenColumns = False Then Column.Selected = True

            RibbonItem.Status = VeltaNoRibbonItem.Statuses.Activated
            RibbonItem.ItemText(True) = "Show column"
        End If

        ' The layout is saved before the display is reset, in either direction.
        ParentQuery.SaveCurrentGridDisplayInQuery()
        OwnerTreeView.ResetDisplay(False)

    End Sub


    Private Function GetNextVisibleColumn(CurrentColumnIndex As Integer) As VeltaNoGridColumn

        '' First we look for a column after. When the index reaches ParentQuery.Columns.Count it means no visible column has been found and so we loop back to look before CurrentColumnIndex.
        Dim IndexVisited As HashSet(Of Integer) = New HashSet(Of Integer)
        ' IndexVisited only ever holds the starting index, so the scans merely skip the column
        ' itself. The forward scan stops after the last index, Count - 1. The backward scan checks
        ' down to index 0.
        IndexVisited.Add(CurrentColumnIndex)
        Dim Index2 As Integer = CurrentColumnIndex
        Do
            If IndexVisited.Contains(Index2) = False Then
                Dim Column As VeltaNoGridColumn = ParentQuery.GetColumnByIndex(Index2)
                If Column.Hidden = False Then
                    Return Column
                End If

            End If
            Index2 += 1
        Loop Until Index2 = ParentQuery.Columns.Count

        '' reset index visited, look backward this time.
        IndexVisited = New HashSet(Of Integer)
        IndexVisited.Add(CurrentColumnIndex)
        Index2 = CurrentColumnIndex
        Do
            If IndexVisited.Contains(Index2) = False Then
                Dim Column As VeltaNoGridColumn = ParentQuery.GetColumnByIndex(Index2)
                If Column.Hidden = False Then
                    Return Column
                End If

            End If
            Index2 -= 1
        Loop Until Index2 = -1

        ''No visible column found.
        Return Nothing

    End Function

    ''' <summary>
    ''' The query's show-hidden flag follows the ribbon item's status rather than toggling on its
    ''' own. Activated turns it on, any other status turns it off.
    ''' </summary>
    Private Sub ShowHiddenColumns(RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Activated
                ParentQuery.ShowHiddenColumns = True

            Case Else
                ParentQuery.ShowHiddenColumns = False
        End Select

        OwnerTreeView.ResetDisplay(False)
    End Sub

#End Region

    Function SetAlternativeSelectedItem() As IVeltaNoUIItem Implements IVeltaNoTreeViewItem.SetAlternativeSelectedItem
        Return Nothing
    End Function

    Sub DrawIndirectSelection(ControlGraphics As Graphics, MousePosition As Point) Implements IVeltaNoUIItem.DrawIndirectSelection

    End Sub

    ''' <summary>
    ''' The hover look is a full column redraw with the hover flag set.
    ''' </summary>
    Sub DrawMouseOver(ControlGraphics As Graphics) Implements IVeltaNoUIItem.DrawMouseOver
        Draw(ControlGraphics, True)

    End Sub

    ''' <summary>
    ''' With no associated child column, the topmost cell is sought across every column of the
    ''' query, so all columns share one top edge. Otherwise only this column's cells count. Ties
    ''' keep the first cell found, and with no cells the result is Nothing.
    ''' </summary>
    Private Function GetHighestCell() As VeltaNoGridCell
        Dim Cell As VeltaNoGridCell = Nothing
        Select Case ParentQuery.AssociatedChildColumn Is Nothing
            Case Is = True

                For Each Item As KeyValuePair(Of String, VeltaNoGridColumn) In ParentQuery.Columns
                    Dim Column As VeltaNoGridColumn = Item.Value

                    For Each ColumnCell As VeltaNoGridCell In Column.Cells
                        If Cell Is Nothing Then
                            Cell = ColumnCell
                        Else
                            If ColumnCell.Top < Cell.Top Then
                                Cell = ColumnCell
                            End If
                        End If
                    Next

                Next


            Case Else
                For Each Cell2 As VeltaNoGridCell In Cells
                    If Cell Is Nothing Then
                        Cell = Cell2
                    Else
                        If Cell2.Top < Cell.Top Then
                            Cell = Cell2
                        End If
                    End If
                Next

        End Select


        Return Cell

    End Function

    ''' <summary>
    ''' This always scans every column of the query, so the result is the grid's lowest cell. It is
    ''' Nothing when no column has cells.
    ''' </summary>
    Private Function GetLowestCell() As VeltaNoGridCell
        Dim Cell As VeltaNoGridCell = Nothing

        For Each Item As KeyValuePair(Of String, VeltaNoGridColumn) In ParentQuery.Columns
            Dim Column As VeltaNoGridColumn = Item.Value

            For Each ColumnCell As VeltaNoGridCell In Column.Cells
                If Cell Is Nothing Then
                    Cell = ColumnCell
                Else
                    If ColumnCell.Bottom > Cell.Bottom Then
                        Cell = ColumnCell
                    End If
                End If
            Next

        Next


        Return Cell

    End Function



    Sub Cut() Implements IVeltaNoTreeViewItem.Cut

    End Sub

    Sub Copy() Implements IVeltaNoTreeViewItem.Copy

    End Sub

    ''' <summary>
    ''' The paste goes through the cells. The whole column's cells become the selection and the
    ''' first cell performs the paste. Missing links from query to form end the call quietly.
    ''' </summary>
    Sub Paste() Implements IVeltaNoTreeViewItem.Paste

        If Cells.Count = 0 Then
            Exit Sub
        End If

        If ParentQuery Is Nothing Then
            Exit Sub
        ElseIf ParentQuery.ParentTreeView Is Nothing Then
            Exit Sub
        ElseIf ParentQuery.ParentTreeView.ParentVeltaNoContainer Is Nothing Then
            Exit Sub
        ElseIf ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
            Exit Sub
        End If

        ' Any exception is caught and dropped, so a failed paste can leave the selection already
        ' changed to this column's cells.
        Try

            Dim VeltaNoUI As IVeltaNoUI = ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm

            VeltaNoUI.SelectedVeltaNoUIItems.Clear()

            For Each Cell In Cells
                VeltaNoUI.AddToSelectedItems(Cell, True, True, False)
            Next

            Dim Cell1 = Cells(0)

            Cell1.Paste()

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Only the first ordered cell's value type decides. Text, Date, DateTime and List sort on raw
    ''' values, and anything else, or a missing cell or value holder, does not.
    ''' </summary>
    Private Function ShouldSortonRawValue() As Boolean
        If Cells Is Nothing OrElse Cells.Count = 0 Then Return False

        Dim Cell As VeltaNoGridCell = Cells(0)


        If Cell Is Nothing Then Return False
        If Cell.SourceVeltaNoValueHolder Is Nothing Then Return False

        Select Case Cell.SourceVeltaNoValueHolder.ValueType
            Case Types.Text, Types.Date, Types.DateTime, Types.List
                Return True

        End Select


        Return False

    End Function



End Class
