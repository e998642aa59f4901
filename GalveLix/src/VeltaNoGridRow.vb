' Represents one row of the grid or tree view that displays a single source object, registered in
' the Rows of the executed query that owns it. The constructor registers the row, builds its
' optional included (secondary) query, header and cells, and may start a sub-query for tree nodes.
' Width, Height, Top, Left and BackColor are computed lazily and held behind cache flags. Top is
' filled in by the tree view's SetRowHeightAndTopValues pass, and each row's Top depends on the
' previous sibling's LowestDecendentBottomValue, which recurses into expanded descendants.
' Selection state is not stored on the row; it is read from and written to the view's
' selected-item collection.
Imports System.ComponentModel
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoGridRow
    Implements VeltaNoInterfaces.IVeltaNoGridRowItem
    Implements IVeltaNoMenuCaller
    ''' <summary>
    ''' Command identifiers kept as string constants; the Public ones can be referenced from outside
    ''' the class, the Private ones only here.
    ''' </summary>
    Public Const cstCreateCataloguePart As String = "CreateCataloguePart"

    Private Const cstOpenProject As String = "OpenProject"
    Private Const cstOpenSavedObject As String = "OpenSavedObject"
    Public Const cstInsertListBlock As String = "InsertListBlock"
    Private Const cstSelectTerminalsBasedOnInteriorConnectedElement As String = "SelectTerminalsBasedOnInteriorConnectedElement"
    Private Const cstSelectTerminalsBasedOnExteriorConnectedElement As String = "SelectTerminalsBasedOnExteriorConnectedElement"
    Private Const cstSelectTerminalsBasedOnNet As String = "SelectJunctionBasedOnNet"
    Private Const cstGroupSelectedTerminals As String = "GroupSelectedTerminals"
    Private Const cstClearQueries As String = "ClearQueries"
    Private Const cstCreateSheet As String = "CreateSheet"
    Private Const cstHideFromCatalogue As String = "Hide from catalogue"
    Private Const cstReachCommunityCatalogue As String = "ReachCommunityCatalogue"

    ''' <summary>
    ''' With no parent query the constructor returns at once, so the row is never added to any Rows
    ''' list and its object, header and cells stay unset.
    ''' </summary>
    Public Sub New(ParentQuery As VeltaNoGridRowExecutedQuery, SourceVeltaNoObject As VeltaNoObject, Optional InitialQuery As VeltaNoExplorerQuery = Nothing, Optional RowIndex As Integer = -1, Optional IsRootRow As Boolean = False)
        If ParentQuery Is Nothing Then Exit Sub
        _ParentQuery = ParentQuery
        _SourceVeltaNoObject = SourceVeltaNoObject
        LastRefreshTime = Now
        ' A RowIndex of -1 appends the row; any other value inserts it at that position, so it
        ' must be a valid position in ParentQuery.Rows.
        If Not RowIndex = -1 Then
            Me.ParentQuery.Rows.Insert(RowIndex, Me)
        Else
            Me.ParentQuery.Rows.Add(Me)
        End If

        ' The included query is built before the header and cells, and the check on IncludedQuery
        ' further down depends on it having been built here.
        If Not Me.ParentQuery.SecondaryQuery Is Nothing Then
            InitialiseSecondaryQuery()
        End If
        _RowHeader = New VeltaNoGridRowHeader(Me, IsRootRow)
        AddCells()
        ' With no query passed in, the source object's own DefaultQuery decides which sub-rows the
        ' row may get.
        If InitialQuery Is Nothing Then InitialQuery = Me.SourceVeltaNoObject.DefaultQuery
        ' A terminal strip row shown in the editor form's main view gets no initial sub-query,
        ' even when one was passed in or supplied by DefaultQuery.
        Dim WorkObject As VeltaNoTerminalStrip = TryCast(Me.SourceVeltaNoObject, VeltaNoTerminalStrip)
        If Not WorkObject Is Nothing Then
            Dim ParentView As VeltaNoView = TryCast(GetView, VeltaNoView)
            If Not ParentView Is Nothing AndAlso Not ParentView.ParentVeltaNoEditorForm Is Nothing Then
                If ParentView.ParentVeltaNoEditorForm.MainView Is ParentView Then
                    InitialQuery = Nothing
                End If
            End If
        End If
        ' Sub-queries are only started for rows whose query is not tied to a parent column; rows
        ' with an included query are marked expanded instead, which runs the SubRowsExpanded
        ' setter and may reset the display.
        If Me.ParentQuery.AssociatedParentColumn Is Nothing Then
            If IncludedQuery Is Nothing Then
                If Not InitialQuery Is Nothing Then
                    ' Only tree-node rows get a sub-query at construction; grid rows do not.
                    If Me.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
                        Dim SubQuery As New VeltaNoGridRowExecutedQuery(Me, InitialQuery)
                    End If
                End If
            Else
                SubRowsExpanded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds IncludedQuery from the parent query's SecondaryQuery, ties it to the parent's child
    ''' column and adds it to that column's IncludedQueries so the column holds every query nested
    ''' under it.
    ''' </summary>
    Private Sub InitialiseSecondaryQuery()
        If Not ParentQuery.SecondaryQuery Is Nothing Then
            IncludedQuery = New VeltaNoGridRowExecutedQuery(Me, ParentQuery.SecondaryQuery)
            IncludedQuery.AssociatedParentColumn = ParentQuery.AssociatedChildColumn
            If Not IncludedQuery.AssociatedParentColumn Is Nothing Then
                IncludedQuery.AssociatedParentColumn.IncludedQueries.Add(IncludedQuery)
            End If
        End If
    End Sub

    Public ReadOnly Property SourceVeltaNoObject As VeltaNoObject Implements VeltaNoInterfaces.IVeltaNoGridRowItem.SourceVeltaNoObject, IVeltaNoUIItem.SourceVeltaNoObject
        Get
            Return _SourceVeltaNoObject
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the source object is not a VeltaNoWorkObject.
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoWorkObject As VeltaNoWorkObject
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        End Get
    End Property

    Private _ConfigurationToolsCarriedBySourceVeltaNoObject As VeltaNoConfigurationTools
    Private ReadOnly Property ConfigurationToolsCarriedBySourceVeltaNoObject As VeltaNoConfigurationTools
        Get
            Return _ConfigurationToolsCarriedBySourceVeltaNoObject
        End Get
    End Property

    Private _CalculatedWidth As Integer
    Private _Width As Integer
    ''' <summary>
    ''' Grid rows run from Left to 20 pixels past the farthest column's right edge, e.g. a farthest
    ''' Right of 400 and Left of 30 give 390; tree nodes take the header width; any other display
    ''' type gives 0.
    ''' </summary>
    Public Property Width As Integer Implements IVeltaNoGridRowItem.Width
        Get
            If _WidthCalculated Then
                Return _CalculatedWidth
            Else
                Dim ReturnValue As Integer
                Try
                    Select Case ParentQuery.RowDisplayType
                        Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                            ReturnValue = ParentQuery.FarthestColumn.Right + 20 - Left
                        Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
                            ReturnValue = RowHeader.Width
                    End Select
                    _CalculatedWidth = ReturnValue
                    _WidthCalculated = True
                Catch ex As Exception
                    ReturnValue = 100
                End Try
                Return ReturnValue
            End If
        End Get
        Set(value As Integer)
            ' The setter resets row positions before storing the value; the getter never reads
            ' _Width.
            If value = _Width Then Exit Property
            ParentQuery.ParentTreeView.ResetPositions()
            _Width = value
        End Set
    End Property

    Private _CalculatedHeight As Integer
    Private _Height As Integer
    ''' <summary>
    ''' For grid rows with included rows, the height reaches from Top to 5 pixels below the deepest
    ''' descendant of the last included row, e.g. Top 100 and bottom 160 give 65; tree nodes use the
    ''' value stored by the setter.
    ''' </summary>
    Public Property Height As Integer Implements IVeltaNoGridRowItem.Height
        Get
            If _HeightCalculated Then
                Return _CalculatedHeight
            Else
                Dim ReturnValue As Integer

                If ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
                    If Not IncludedQuery Is Nothing Then
                        If IncludedQuery.Rows.Count > 0 Then
                            ReturnValue = IncludedQuery.Rows(IncludedQuery.Rows.Count - 1).LowestDecendentBottomValue - Top + 5
                        Else
                            ReturnValue = HighestTextCell
                        End If
                    Else
                        ReturnValue = HighestTextCell
                    End If
                Else
                    ReturnValue = _Height
                End If
                ' No row is shorter than the tree view's MinimumRowHeight, whichever branch
                ' produced the value.
                If ReturnValue < ParentQuery.ParentTreeView.MinimumRowHeight Then ReturnValue = ParentQuery.ParentTreeView.MinimumRowHeight
                _CalculatedHeight = ReturnValue
                _HeightCalculated = True
                Return ReturnValue
            End If
        End Get
        Set(value As Integer)
            ' The height can only grow; smaller or equal values are ignored. The tree view grows
            ' by the difference, e.g. going from 20 to 30 adds 10 to its height.
            If value <= Height Then Exit Property
            ParentQuery.ParentTreeView.ResetPositions()
            Dim delta As Integer = value - Height
            ParentQuery.ParentTreeView.Height += delta
            _Height = value
        End Set
    End Property

    ''' <summary>
    ''' Rows of the root query sit at 0. Otherwise the first read outside a layout pass starts the
    ''' tree view's full pass and returns whatever that pass cached for this row.
    ''' </summary>
    Public ReadOnly Property Top As Integer Implements IVeltaNoGridRowItem.Top
        Get
            If _TopCalculated Then
                Return _CalculatedTop
            Else
                If ParentQuery Is Nothing OrElse ParentQuery.IsRootQuery Then
                    _CalculatedTop = 0
                    _TopCalculated = True
                    Return 0
                End If
                If Not ParentQuery.ParentTreeView.RowPositionsBeingCalculated Then
                    ParentQuery.ParentTreeView.SetRowHeightAndTopValues()
                    Return _CalculatedTop
                End If
                Dim ReturnValue As Integer
                Try
                    ' A row that is no longer in its parent's Rows reports 0 without caching it.
                    If Not ParentQuery.Rows.Contains(Me) Then
                        Return 0
                    End If
                    Dim RowIndex As Integer = ParentQuery.Rows.IndexOf(Me)
                    If RowIndex = 0 Then
                        ' The first grid row sits 5 pixels below its query's top, and also below
                        ' the column header height when the query is tied to a column of the first
                        ' parent row that has sub-rows and the source query shows sub column
                        ' headers.
                        If ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
                            If ParentQuery.AssociatedParentColumn Is Nothing OrElse (Not ParentQuery.ParentRow Is ParentQuery.ParentRow.ParentQuery.GetFirstRowWithSubRows()) Or Not ParentQuery.SourceQuery.ShowSubColumnHeaders Then
                                ReturnValue = ParentQuery.Top + 5
                            Else
                                ReturnValue = ParentQuery.Top + ParentQuery.ParentTreeView.ColumnHeaderHeight + 5
                            End If
                        Else
                            ReturnValue = ParentQuery.Top
                        End If
                    Else
                        ' Later rows start below the previous sibling's deepest displayed
                        ' descendant, so expanding a sibling pushes this row down; the 1 added
                        ' next leaves a one-pixel gap, e.g. 120 gives 121.
                        ReturnValue = ParentQuery.Rows(RowIndex - 1).LowestDecendentBottomValue
                    End If
                    ReturnValue += 1
                Catch ex As Exception
                    ReturnValue = 0
                End Try
                _CalculatedTop = ReturnValue
                _TopCalculated = True
                Return ReturnValue
            End If
        End Get
    End Property

    Private _CalculatedLeft As Integer
    Private _Left As Integer
    ''' <summary>
    ''' Rows without a parent query or parent row, and the root row, start at 0. Column-linked rows
    ''' sit 5 pixels right of the column; other rows sit one indent right of their parent row, so
    ''' with a root at 0 and an indent of 16 a grandchild gets 32.
    ''' </summary>
    Public ReadOnly Property Left As Integer Implements IVeltaNoGridRowItem.Left
        Get
            If _LeftCalculated Then
                Return _CalculatedLeft
            End If
            Dim ReturnValue As Integer
            Select Case True
                Case ParentQuery Is Nothing
                    ReturnValue = 0
                Case ParentQuery.ParentRow Is Nothing
                    ReturnValue = 0
                Case Me Is ParentQuery.ParentTreeView.RootRow
                    ReturnValue = 0
                Case Else
                    If Not ParentQuery.AssociatedParentColumn Is Nothing Then
                        ReturnValue = ParentQuery.AssociatedParentColumn.Left + 5
                    Else
                        ReturnValue = ParentQuery.ParentRow.Left + ParentQuery.ParentTreeView.RowIndentValue
                    End If
            End Select
            _CalculatedLeft = ReturnValue
            _LeftCalculated = True
            Return ReturnValue
        End Get
    End Property

    Public ReadOnly Property Bottom As Integer Implements IVeltaNoGridRowItem.Bottom
        Get
            Return Top + Height
        End Get
    End Property

    Public ReadOnly Property Right As Integer
        Get
            Return Left + Width
        End Get
    End Property

    Public ReadOnly Property HalfHeight As Integer
        Get
            ' Height / 2 is a floating division converted back to Integer with banker's rounding,
            ' so 25 gives 12 (12.5 rounds to even) and 27 gives 14.
            Return Height / 2
        End Get
    End Property

    ''' <summary>
    ''' Built from Left, Top, Width and Height in content coordinates, without the tree view's
    ''' vertical scroll offset, which IsVisible subtracts.
    ''' </summary>
    Public ReadOnly Property DisplayedArea As Rectangle
        Get
            Dim ReturnValue As New Rectangle
            With ReturnValue
                .X = Left
                .Y = Top
                .Width = Width
                .Height = Height
            End With
            Return ReturnValue
        End Get
    End Property

    Private _Cells As List(Of VeltaNoGridCell) = New List(Of VeltaNoGridCell)
    Public ReadOnly Property Cells As List(Of VeltaNoGridCell)
        Get
            Return _Cells
        End Get
    End Property

    Public ReadOnly Property Index As Integer Implements IVeltaNoGridRowItem.Index
        Get
            If ParentQuery Is Nothing Then Return 0
            Return ParentQuery.Rows.IndexOf(Me)
        End Get
    End Property

    Private _CashedBackColor As Color
    ''' <summary>
    ''' Cached after the first read. Tree nodes and rows of column-linked queries always use the
    ''' even colour; other grid rows alternate by index, so rows 0 and 2 are even and row 1 is odd.
    ''' </summary>
    Public ReadOnly Property BackColor As Color Implements IVeltaNoGridRowItem.BackColor
        Get
            If _BackColorCashed Then
                Return _CashedBackColor
            End If
            Select Case ParentQuery.RowDisplayType
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
                    _CashedBackColor = ParentQuery.ParentTreeView.EvenRowsBackColor
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                    Select Case True
                        Case Not ParentQuery.AssociatedParentColumn Is Nothing, Not ParentQuery.AssociatedChildColumn Is Nothing
                            _CashedBackColor = ParentQuery.ParentTreeView.EvenRowsBackColor
                        Case ParentQuery.Rows.IndexOf(Me) Mod 2 = 0
                            _CashedBackColor = ParentQuery.ParentTreeView.EvenRowsBackColor
                        Case Else
                            _CashedBackColor = ParentQuery.ParentTreeView.OddRowsBackColor
                    End Select
            End Select
            _BackColorCashed = True
            Return _CashedBackColor
        End Get
    End Property
    ''' <summary>
    ''' Follows the same even/odd rules as BackColor but is computed on every read.
    ''' </summary>
    Public ReadOnly Property ReadOnlyBackColor As Color
        Get
            Select Case ParentQuery.RowDisplayType
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
                    Return ParentQuery.ParentTreeView.EvenRowsReadOnlyBackColor
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                    Select Case True
                        Case Not ParentQuery.AssociatedParentColumn Is Nothing, Not ParentQuery.AssociatedChildColumn Is Nothing
                            Return ParentQuery.ParentTreeView.EvenRowsReadOnlyBackColor
                        Case ParentQuery.Rows.IndexOf(Me) Mod 2 = 0
                            Return ParentQuery.ParentTreeView.EvenRowsReadOnlyBackColor
                        Case Else
                            Return ParentQuery.ParentTreeView.OddRowsReadOnlyBackColor
                    End Select
            End Select
        End Get
    End Property
    Private _StandardForColor As Color
    Private _DarkModeForColor As Color
    Public ReadOnly Property ForeColor As Color Implements IVeltaNoGridRowItem.ForeColor
        Get
            ' Both colours are filled in on first use, and the session's DarkMode setting decides
            ' which one is returned on each read.
            If _StandardForColor.IsEmpty OrElse _DarkModeForColor.IsEmpty Then
                _StandardForColor = Color.FromArgb(255, 20, 20, 20)
                _DarkModeForColor = Color.FromArgb(255, 230, 230, 230)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeForColor
                Case Else
                    Return _StandardForColor
            End Select
        End Get
    End Property

    Private _SubRowsExpanded As Boolean = False
    Public Property SubRowsExpanded As Boolean
        Get
            Return _SubRowsExpanded
        End Get
        Set(value As Boolean)
            ' Collapsing moves the selection up to this row when a selected item lies inside it,
            ' so the selection does not end up in hidden rows.
            If value = _SubRowsExpanded Then Exit Property
            _SubRowsExpanded = value
            Dim QueryNotYetDisplayed As Boolean = False
            If Not value Then
                If AreSelectedItemsDescendents And Not GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Me) Then ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.AddToSelectedItems(Me, False, False, False)
            Else
                ' Expanding flags every executed query that had not yet been displayed as
                ' displayed.
                For Each EQ In ExecutedQueries
                    If Not EQ.HasBeenDisplayed Then
                        EQ.HasBeenDisplayed = True
                        QueryNotYetDisplayed = True
                    End If
                Next
            End If
            ' The display is reset only when refresh is not suspended, no tree-expanding query is
            ' running and no query was shown here for the first time.
            If Not VeltaNoGlobalStuff.Session.SuspendRefresh AndAlso ParentQuery.ParentTreeView.TreeExpandingQuery Is Nothing AndAlso Not QueryNotYetDisplayed Then ParentQuery.ParentTreeView.ResetDisplay(False)
        End Set
    End Property

    Private _FieldsExpanded As Boolean = False
    Public Property FieldsExpanded As Boolean Implements IVeltaNoGridRowItem.FieldsExpanded
        Get
            Return _FieldsExpanded
        End Get
        Set(value As Boolean)
            ' Any real change to the fields state redraws the whole tree view.
            If value = _FieldsExpanded Then Exit Property
            _FieldsExpanded = value
            ParentQuery.ParentTreeView.ResetDisplay(False)
        End Set
    End Property

    Public ReadOnly Property ParentQuery As VeltaNoGridRowExecutedQuery
        Get
            Return _ParentQuery
        End Get
    End Property

    Private _ExecutedQueries As New List(Of VeltaNoGridRowExecutedQuery)
    Public ReadOnly Property ExecutedQueries As List(Of VeltaNoGridRowExecutedQuery)
        Get
            Return _ExecutedQueries
        End Get
    End Property

    Public Property RowHeader As VeltaNoGridRowHeader
        Get
            Return _RowHeader
        End Get
        Set(value As VeltaNoGridRowHeader)
            _RowHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Selection is read from the view's selected-item collection, so the row is unselected
    ''' whenever it has no view or UI.
    ''' </summary>
    Public Property Selected As Boolean Implements IVeltaNoGridRowItem.Selected, IVeltaNoUIItem.Selected
        Get
            If GetView Is Nothing Then Return False
            If GetView.ParentVeltaNoUI Is Nothing Then Return False
            If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Me) Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value = Selected Then Exit Property
            If ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then Exit Property
            ' Selecting adds the row to the form's selection and, unless Ctrl is held, points a
            ' shown graphical display at this row's object.
            If value Then
                ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.AddToSelectedItems(Me, False, False, False)
                If ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count > 0 AndAlso Not My.Computer.Keyboard.CtrlKeyDown Then
                    Dim WorkView As VeltaNoView = TryCast(GetView, VeltaNoView)
                    If Not WorkView Is Nothing AndAlso WorkView.GraphicalDisplayShown Then
                        WorkView.GraphicalDisplay.SourceVeltaNoObject = SourceVeltaNoObject
                    End If
                End If
            Else
                ' Deselecting does not remove the row itself; it asks the UI to make sure some
                ' object stays selected.
                GetView.ParentVeltaNoUI.EnsureAnObjectIsSelected()
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when another selected item shows the same source object, or when the source object's
    ''' ExtendedSelectedIndirect accepts that item's object; the row's own selection is skipped.
    ''' </summary>
    Public ReadOnly Property SelectedIndirect As Boolean Implements IVeltaNoGridRowItem.SelectedIndirect, IVeltaNoUIItem.SelectedIndirect
        Get
            If GetView Is Nothing Then Return False
            For Each SelectedItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                If SelectedItem Is Me Then Continue For
                Select Case True
                    Case SelectedItem.SourceVeltaNoObject Is SourceVeltaNoObject
                        Return True
                    Case SourceVeltaNoObject.ExtendedSelectedIndirect(SelectedItem.SourceVeltaNoObject)
                        Return True
                End Select
            Next
            Return False
        End Get
    End Property


    Private _SelectedBackColor As Color = Color.DarkGray
    Public Property SelectedBackColor As Color Implements IVeltaNoGridRowItem.SelectedBackColor
        Get
            Return _SelectedBackColor
        End Get
        Set(value As Color)
            _SelectedBackColor = value
        End Set
    End Property

    Private _MouseOver As Boolean
    Public Property MouseOver As Boolean Implements IVeltaNoGridRowItem.MouseOver, IVeltaNoUIItem.MouseOver
        Get
            Return _MouseOver
        End Get
        Set(value As Boolean)
            _MouseOver = value
        End Set
    End Property
    Private _IndirectMouseOver As Boolean
    Public Property IndirectMouseOver As Boolean Implements IVeltaNoGridRowItem.IndirectMouseOver, IVeltaNoUIItem.IndirectMouseOver
        Get
            Return _IndirectMouseOver
        End Get
        Set(value As Boolean)
            If value = _IndirectMouseOver Then Exit Property
            _IndirectMouseOver = value
            GetView.Invalidate()
        End Set
    End Property


    Private Shared _StandardMouseOverBackColor As Color
    Private Shared _DarkModeMouseOverBackColor As Color
    ''' <summary>
    ''' The colours are Shared, so every row uses the same pair; the setter ignores what is
    ''' assigned.
    ''' </summary>
    Public Property MouseOverBackColor As Color Implements IVeltaNoGridRowItem.MouseOverBackColor
        Get
            If _StandardMouseOverBackColor.IsEmpty OrElse _DarkModeMouseOverBackColor.IsEmpty Then
                _StandardMouseOverBackColor = Color.FromArgb(255, 195, 195, 195)
                _DarkModeMouseOverBackColor = Color.FromArgb(255, 135, 135, 135)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeMouseOverBackColor
                Case Else
                    Return _StandardMouseOverBackColor
            End Select
        End Get
        Set(value As Color)

        End Set
    End Property

    Public ReadOnly Property ItemRegion As Region
        Get
            Return VeltaNoControlDisplayTools.GetGridItemRegion(Me)
        End Get
    End Property

    Public ReadOnly Property SelectableArea As Rectangle
        Get
            Return DisplayedArea
        End Get
    End Property

    Public ReadOnly Property HighlightedArea As Rectangle Implements IVeltaNoGridRowItem.HighlightedArea
        Get
            Return DisplayedArea
        End Get
    End Property

    ''' <summary>
    ''' Looks at the executed queries' result lists rather than their rows, so a row counts as
    ''' having children even while collapsed.
    ''' </summary>
    Public ReadOnly Property HasChildren As Boolean
        Get
            For Each EQ In ExecutedQueries
                If EQ.QueryResult.ResultList.Count > 0 Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property WidestTextCell As Integer Implements IVeltaNoGridRowItem.WidestTextCell
        Get
            Return _WidestTextCell
        End Get
    End Property

    Public ReadOnly Property HighestTextCell As Integer Implements IVeltaNoGridRowItem.HighestTextCell
        Get
            Return _HighestTextCell
        End Get
    End Property

    ''' <summary>
    ''' With fields expanded the area runs down to the last cell's bottom and across to the first
    ''' cell's right edge, so Cells must hold at least one cell then.
    ''' </summary>
    Public ReadOnly Property ExtendedArea As Rectangle Implements IVeltaNoGridRowItem.ExtendedArea
        Get
            Dim ReturnValue As New Rectangle
            With ReturnValue
                .X = Left
                .Y = Top
                Select Case True
                    Case Not FieldsExpanded
                        .Height = Height
                        .Width = Width
                    Case FieldsExpanded
                        .Height = Cells(Cells.Count - 1).Bottom - Top
                        .Width = Cells(0).Right - Left
                End Select
            End With
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Follows the last executed query's last row down through expanded rows, e.g. an expanded row
    ''' whose last child is collapsed with Bottom 180 gives 180. An empty last query gives its own
    ''' Bottom, and rows under a child column use their own cells or Bottom.
    ''' </summary>
    Public ReadOnly Property LowestDecendentBottomValue As Integer
        Get
            If SubRowsExpanded And ExecutedQueries.Count > 0 And ParentQuery.AssociatedChildColumn Is Nothing Then
                Dim LastExecutedQuery As VeltaNoGridRowExecutedQuery
                LastExecutedQuery = ExecutedQueries(ExecutedQueries.Count - 1)
                If LastExecutedQuery.Rows.Count > 0 Then
                    Return LastExecutedQuery.Rows(LastExecutedQuery.Rows.Count - 1).LowestDecendentBottomValue
                Else
                    Return LastExecutedQuery.Bottom
                End If
            Else
                If FieldsExpanded Then
                    Return Cells(Cells.Count - 1).Bottom
                Else
                    Return Bottom
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' A row is displayed only when every ancestor up to the root query or root row is expanded;
    ''' one collapsed ancestor hides it.
    ''' </summary>
    Public ReadOnly Property Displayed As Boolean Implements IVeltaNoGridRowItem.Displayed
        Get
            If ParentQuery.IsRootQuery Then Return True
            If ParentQuery.ParentTreeView.RootRow Is Me Then Return True
            If ParentQuery.ParentRow.SubRowsExpanded Then Return ParentQuery.ParentRow.Displayed
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Grid rows always show their cells; tree nodes show them only while their fields are
    ''' expanded.
    ''' </summary>
    Public ReadOnly Property CellsDisplayed As Boolean
        Get
            Select Case True
                Case ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                    Return True
                Case FieldsExpanded
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Property LastRefreshTime As Date

    Private ReadOnly Property BeingRemoved As Boolean
        Get
            Return _BeingRemoved
        End Get
    End Property

    ''' <summary>
    ''' Checks the row, its cells and, recursively, every row of its executed queries, whether or
    ''' not they are expanded.
    ''' </summary>
    Private ReadOnly Property AreSelectedItemsDescendents As Boolean
        Get
            If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Me) Then Return True
            For Each Cell In Cells
                If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Cell) Then Return True
            Next
            For Each EQ In ExecutedQueries
                For Each Row In EQ.Rows
                    If Row.AreSelectedItemsDescendents Then Return True
                Next
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the row has no parent query or that query has no tree view.
    ''' </summary>
    Public ReadOnly Property GetView As VeltaNoInterfaces.IVeltaNoView Implements IVeltaNoUIItem.GetView

        Get
            If Not ParentQuery Is Nothing Then
                If Not ParentQuery.ParentTreeView Is Nothing Then
                    Return ParentQuery.ParentTreeView.GetView
                End If
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property GraphicsOwnerControl As Control Implements IVeltaNoUIItem.GraphicsOwnerControl
        Get
            If ParentQuery Is Nothing Then Return Nothing
            Return ParentQuery.ParentTreeView
        End Get
    End Property

    Private _IncludedQuery As VeltaNoGridRowExecutedQuery = Nothing
    Public Property IncludedQuery As VeltaNoGridRowExecutedQuery
        Get
            Return _IncludedQuery
        End Get
        Set(value As VeltaNoGridRowExecutedQuery)
            _IncludedQuery = value
        End Set
    End Property

    Public ReadOnly Property UseExtendedLabel As Boolean
        Get
            Dim ReturnValue As Boolean = False
            ' The root row always uses the extended label; other rows follow their query's source
            ' query, and default to False without one.
            If IsRootRow Then Return True
            If Not ParentQuery.SourceQuery Is Nothing Then ReturnValue = ParentQuery.SourceQuery.UseExtendedLabel
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Also true while the tree view has no root row at all.
    ''' </summary>
    Public ReadOnly Property IsRootRow As Boolean
        Get
            If Me Is ParentQuery.ParentTreeView.RootRow Then
                Return True
            ElseIf ParentQuery.ParentTreeView.RootRow Is Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Terminal junction rows listed under a query named "Terminal junctions" report level 2; every
    ''' other row reports 1.
    ''' </summary>
    Public ReadOnly Property InducedParenthoodLevel As Integer Implements IVeltaNoGridRowItem.InducedParenthoodLevel, IVeltaNoUIItem.InducedParenthoodLevel
        Get
            Dim JunctionObject As VeltaNoTerminalJunction = TryCast(SourceVeltaNoObject, VeltaNoTerminalJunction)
            If Not JunctionObject Is Nothing Then
                If Not ParentQuery Is Nothing Then
                    If ParentQuery.SourceQuery.Name = "Terminal junctions" Then Return 2
                End If
            End If
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The displayed area is shifted by the scroll offset into view coordinates and counts as
    ''' visible when any part falls between 0 and the view height. For example, Top 500, Height 20
    ''' and offset 600 give a bottom of -80, so the row is not visible. Rows with expanded fields
    ''' always count as visible.
    ''' </summary>
    Private ReadOnly Property IsVisible() As Boolean
        Get
            Dim ConstrainingArea As New Rectangle
            ConstrainingArea = DisplayedArea
            ConstrainingArea.Y -= ParentQuery.ParentTreeView.VerticalOffSet
            Select Case True
                Case FieldsExpanded
                    Return True
                Case ConstrainingArea.Bottom < 0
                    Return False
                Case ConstrainingArea.Top > ParentQuery.ParentTreeView.Height
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The row is drawn first, then the grid columns on top of it for grid rows, then any
    ''' bridgelines that pass over it, so later layers overdraw the row.
    ''' </summary>
    Public Sub DrawSelected(GridGraphics As Graphics, BackColor As Color, Optional Delta As Point = Nothing) Implements IVeltaNoGridRowItem.DrawSelected, IVeltaNoUIItem.DrawSelected
        Draw(GridGraphics, False, True, False)
        If ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then ParentQuery.DrawColumns(GridGraphics)
        DrawPotentialBridgelinesPassingOver(GridGraphics)
    End Sub

End Class
