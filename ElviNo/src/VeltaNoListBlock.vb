' Shows the objects returned by a query as a table. Child column objects supply the header texts
' and cell values, and each listed object gets one row. Row lines, column lines and text outlines
' are built as cached paths in the block's own frame, where Y starts at 0 and decreases downward.
' Those paths are then zoomed, rotated and placed for Draw, DrawSelected or export. SetQuery runs
' the Query text on the represented work object and keeps the result in QueryResults; blocks
' chained by "SplitWith" links each show a consecutive slice of the displayed objects, ordered by
' where the blocks sit. Most values are cached lazily from the class's property definitions, and
' ResetCashedValues clears them together, so property changes, requeries and splits end in a reset
' that rebuilds everything on the next read.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

''' <summary>
''' Carries its own query results through the IVeltaNoQueryResultCarrier members at the end of the
''' class, so a query result re-run elsewhere can hand itself back through QueryResultRequeried.
''' </summary>
Public Class VeltaNoListBlock
    Inherits VeltaNoWorkBlock
    Implements VeltaNoInterfaces.IVeltaNoQueryResultCarrier

    ''' <summary>
    ''' Blank-creation path: only the base constructor runs, so no parent is notified and no query
    ''' is executed here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Forwards the placement arguments to the base constructor, with True and an empty string
    ''' fixed for two of its positional parameters. It then raises ObjectChildAdded on the parent
    ''' unless a derived class is constructing the block.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "List header", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "", ReferencePoint)
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' After a paste, links the block to a work object and runs its query. A pending instant view
    ''' takes precedence over a pending list view. If the block is still unlinked, the source object
    ''' query decides: one result is taken directly, while zero or several results open a
    ''' single-selection explorer, and an empty selection deletes this block.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        ' The source object query below runs from RootWorkObject, and the whole link step is
        ' skipped without one.
        If RootWorkObject Is Nothing Then
            Exit Sub
        End If

        ' Blocks pasted into a library or into a graphical grouping keep whatever link they came
        ' with and run no query.
        If Me.IsInLibrary Then Exit Sub
        If Me.ParentGraphicalGrouping IsNot Nothing Then Exit Sub
        ' The instant-view case is tested inside this check, so it is reached only while a list
        ' view insertion is also pending; when both are pending, the instant view is the one
        ' linked.
        If Session.ListViewBeingInserted IsNot Nothing Then
            Select Case True
                Case Session.InstantViewBeingInserted IsNot Nothing
                    ' Links to the instant view's source work object and then detaches the instant
                    ' view from its owner view, a step the list view case does not take.
                    LinkWithWorkObject(Session.InstantViewBeingInserted.SourceVeltaNoWorkObject, True, True)
                    'Instant view specific.
                    Session.InstantViewBeingInserted.RemoveOwnerView()

                Case Session.ListViewBeingInserted IsNot Nothing
                    LinkWithWorkObject(Session.ListViewBeingInserted.SourceVeltaNoWorkObject, True, True)
            End Select
        End If

        ' Skipped when a represented work object is already present, for example after one of the
        ' view links above.
        If Me.RepresentedWorkObject Is Nothing Then
            Dim SourceWorkObject As VeltaNoWorkObject = Nothing

            ' Parsed as (SourceObjectQuery = "") = False. Visual Basic treats a Nothing string as
            ' equal to "", so both an empty and a missing query skip this branch.
            If SourceObjectQuery = "" = False Then
                Dim QueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
                ' Runs from the root work object because this block has no represented work object
                ' yet, and the blank result is replaced by whatever ExecuteQuery returns.
                QueryResult = RootWorkObject.ExecuteQuery(SourceObjectQuery, QueryResult)

                Select Case True
                    ' Exactly one result is taken directly as the source; it becomes Nothing if
                    ' that result is not a work object. Zero results and two or more results both
                    ' fall through to the explorer.
                    Case QueryResult.ResultList.Count = 1
                        SourceWorkObject = TryCast(QueryResult.ResultList(0), VeltaNoWorkObject)
                    Case Else
                        ' The explorer query is derived from the same query string; when none can
                        ' be derived, no explorer opens and SourceWorkObject stays Nothing,
                        ' leaving the block unlinked but not deleted.
                        Dim ExplorationQuery = RootWorkObject.GetExplorerQueryFromQueryString(SourceObjectQuery)
                        If ExplorationQuery Is Nothing = False Then
                            ' Single-selection mode with a simple tree view; only the first
                            ' returned item is used, and a non-work-object item gives Nothing.
                            Dim ListResultList = Session.ActiveUI.ShowExplorer(RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.SingleSelectionMode, VeltaNoInterfaces.TreeViewSetups.SimpleTreeView, , ExplorationQuery, True, , False, False)
                            If ListResultList Is Nothing = False AndAlso ListResultList.Count > 0 Then
                                SourceWorkObject = TryCast(ListResultList(0), VeltaNoWorkObject)
                            Else
                                ' An empty or cancelled selection deletes the block just pasted;
                                ' execution then continues, removes the query result, and skips
                                ' the link because SourceWorkObject is still Nothing.
                                DeleteObject()
                            End If
                        End If
                End Select

                ' The temporary query result is removed on every path that ran a query, once the
                ' source has been chosen.
                QueryResult.Remove()

                If SourceWorkObject Is Nothing = False Then
                    ' The link comes first because SetQuery exits while RepresentedWorkObject is
                    ' Nothing.
                    LinkWithWorkObject(SourceWorkObject, True, False)
                    SetQuery()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the "Query" definition's value once and keeps it until the cached definition reference
    ''' is cleared, by the setter or by UpdateCashedProperty; ResetCashedValues leaves this cache in
    ''' place.
    ''' </summary>
    Public Property Query As String
        Get
            If _CashedQueryPropertyDefinition Is Nothing Then
                _CashedQueryPropertyDefinition = Me.Class.PropertyDefinition("Query")
                _CashedQuery = _CashedQueryPropertyDefinition.GetValue(Me)
            End If
            Return _CashedQuery
        End Get
        Set(ByVal value As String)
            ' Clearing the definition reference before the write makes the next get fetch the
            ' stored value again instead of returning the old text.
            _CashedQueryPropertyDefinition = Nothing
            Me.Class.PropertyDefinition("Query").SetValue(Me, value)
        End Set
    End Property
    Private _CashedQuery As String
    Private _CashedQueryPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Cached as a Boolean derived from the "Sort ascending" text; the cache is rebuilt only after
    ''' the definition reference is cleared, which the setter and UpdateCashedProperty both do.
    ''' </summary>
    Public Property SortAscending As Boolean
        Get
            If _CashedSortAscendingPropertyDefinition Is Nothing Then
                _CashedSortAscendingPropertyDefinition = Me.Class.PropertyDefinition("Sort ascending")
                Select Case True
                    ' A class without this definition reads as ascending. Otherwise only
                    ' cstVeltaNoTRUE means ascending.
                    Case _CashedSortAscendingPropertyDefinition Is Nothing
                        _CashedSortAscending = True
                    ' The stored text is compared with cstVeltaNoTRUE, so any other text, an empty
                    ' one included, reads as descending.
                    Case _CashedSortAscendingPropertyDefinition.GetValue(Me) = cstVeltaNoTRUE
                        _CashedSortAscending = True
                    Case Else
                        _CashedSortAscending = False
                End Select
            End If
            Return _CashedSortAscending
        End Get
        Set(ByVal value As Boolean)
            _CashedSortAscendingPropertyDefinition = Me.Class.PropertyDefinition("Sort ascending")
            'The actual value holding the chasedSortAscending variable will be updated
            'when the RaiseEvent_ObjectValueChanged for the propertydefinition will be triggered.
            Select Case True
                Case _CashedSortAscendingPropertyDefinition Is Nothing
                    'The VeltaNoListBlock instance is being created.
                    'Do nothing.
                Case value = True
                    _CashedSortAscendingPropertyDefinition.SetValue(Me, cstVeltaNoTRUE)
                Case Else
                    _CashedSortAscendingPropertyDefinition.SetValue(Me, cstVeltaNoFALSE)
            End Select
            ' Dropping the definition reference makes the next get re-read the stored value
            ' instead of the previously cached Boolean.
            _CashedSortAscendingPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedSortAscending As Boolean
    Private _CashedSortAscendingPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Same caching pattern as Query, read from the "Sorting query" definition; SetQuery sorts only
    ''' when this text is not blank.
    ''' </summary>
    Public Property SortingQuery As String
        Get
            If _CashedSortingQueryPropertyDefinition Is Nothing Then
                _CashedSortingQueryPropertyDefinition = Me.Class.PropertyDefinition("Sorting query")
                _CashedSortingQuery = _CashedSortingQueryPropertyDefinition.GetValue(Me)
            End If
            Return _CashedSortingQuery
        End Get
        Set(ByVal value As String)
            _CashedSortingQueryPropertyDefinition = Me.Class.PropertyDefinition("Sorting query")
            ' A class without a "Sorting query" definition ignores the write.
            If _CashedSortingQueryPropertyDefinition Is Nothing = False Then
                _CashedSortingQueryPropertyDefinition.SetValue(Me, value)
            End If
            _CashedSortingQueryPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedSortingQuery As String = ""
    Private _CashedSortingQueryPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Built lazily from Children. It is cleared whenever a child is added or removed and by
    ''' ResetCashedValues, so it follows the current child order.
    ''' </summary>
    Public ReadOnly Property Columns As VeltaNoDictionary
        Get
            If _CashedColumns Is Nothing Then
                _CashedColumns = New VeltaNoDictionary()
                ' Only children of type VeltaNoListBlockColumn count. Their order in Children.List
                ' gives the left-to-right column order used for every cumulative X.
                For Each LoopedObject As VeltaNoObject In Me.Children.List
                    Dim LoopedColumn As VeltaNoListBlockColumn = TryCast(LoopedObject, VeltaNoListBlockColumn)
                    If LoopedColumn Is Nothing = False Then
                        _CashedColumns.Add(LoopedColumn)
                    End If
                Next
            End If
            Return _CashedColumns
        End Get
    End Property
    Private _CashedColumns As VeltaNoDictionary
    ''' <summary>
    ''' A Nothing cache marks the text as stale. The setter writes only when the value differs from
    ''' the cache and then clears the cache, so the next read fetches the stored text.
    ''' </summary>
    Private Property SourceObjectQuery As String
        Get
            If _CashedSourceObjectQuery Is Nothing Then
                _CashedSourceObjectQuery = Me.Class.PropertyDefinition("Source object query").GetValue(Me)
            End If
            Return _CashedSourceObjectQuery
        End Get
        Set(ByVal value As String)
            ' Compared against the cached text, which is Nothing if never read; since Nothing
            ' equals "" in this comparison, writing an empty value at that point does nothing.
            If value = _CashedSourceObjectQuery = False Then
                Me.Class.PropertyDefinition("Source object query").SetValue(Me, value)
                _CashedSourceObjectQuery = Nothing
            End If
        End Set
    End Property
    Private _CashedSourceObjectQuery As String
    Private ReadOnly Property SelectionLineWidth As Integer
        Get
            Return _SelectionLineWidth
        End Get
    End Property
    Private _SelectionLineWidth As Integer = 1
    ''' <summary>
    ''' Scaling is allowed; Scale then enters the width check, the displayed area and the row and
    ''' column line coordinates below.
    ''' </summary>
    Public Overrides ReadOnly Property CanScale As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The stored value is the family name in "Font name"; the getter builds a FontFamily from it
    ''' and caches both the definition and the family object.
    ''' </summary>
    Public Property Font As FontFamily
        Get
            ' Or evaluates both sides, and either missing piece rebuilds the family, for instance
            ' after ResetCashedValues has disposed and cleared it.
            If _CashedFontPropertyDefinition Is Nothing Or _CashedFont Is Nothing Then
                _CashedFontPropertyDefinition = Me.Class.PropertyDefinition("Font name")
                _CashedFont = New FontFamily(_CashedFontPropertyDefinition.GetValue(Me))
            End If
            Return _CashedFont
        End Get
        Set(ByVal value As FontFamily)
            Me.Class.PropertyDefinition("Font name").SetValue(Me, value.Name)
            ' The old FontFamily is disposed and both cache fields cleared, so the next get
            ' constructs a fresh family from the name just written.
            If _CashedFont Is Nothing = False Then
                _CashedFont.Dispose()
            End If
            _CashedFont = Nothing
            _CashedFontPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedFont As FontFamily
    Private _CashedFontPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Stored as ARGB integer text in "Font color". The cache is rebuilt whenever the definition
    ''' reference is Nothing, which the setter and ResetCashedValues both cause.
    ''' </summary>
    Public Property FontColor As Color
        Get
            Select Case True
                Case _CashedFontColorPropertyDefinition Is Nothing
                    _CashedFontColorPropertyDefinition = Me.Class.PropertyDefinition("Font color")
                    _CashedFontColor = Color.FromArgb(CInt(_CashedFontColorPropertyDefinition.GetValue(Me)))
                    ' The dark-mode conversion is applied when the cache is built, so a later
                    ' change of Session.DarkMode or Session.IsPrinting shows only after the cache
                    ' is cleared.
                    If Session.DarkMode AndAlso Session.IsPrinting = False Then
                        _CashedFontColor = VeltaNoCommonControlTools.GetDarkModeColor(_CashedFontColor, False, True)
                    End If
            End Select

            Select Case True
                ' Monochrome printing overrides the cached color with black without touching the
                ' cache, so normal drawing afterwards still gets the cached color.
                Case Session.IsPrinting AndAlso Session.PrintToMonochrome
                    Return Color.FromArgb(0, 0, 0)
                Case Else
                    Return _CashedFontColor
            End Select
        End Get
        Set(ByVal value As Color)
            ' Written as the signed ARGB integer text; for example, opaque red is written as
            ' "-65536", which the getter parses back with CInt.
            Me.Class.PropertyDefinition("Font color").SetValue(Me, value.ToArgb.ToString())
            _CashedFontColorPropertyDefinition = Nothing
            ' A full reset follows so that text paths and other cached values are rebuilt with the
            ' new color.
            ResetCashedValues(True)
        End Set
    End Property
    Private _CashedFontColor As Color = Nothing
    Private _CashedFontColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Returns the stored "Font size" multiplied by 10 and by the environment's text size
    ''' adjustment, rounded to an Integer and cached until the definition reference is cleared.
    ''' </summary>
    Public Property FontSize As Single
        Get
            If _CashedFontSizePropertyDefinition Is Nothing Then
                _CashedFontSizePropertyDefinition = Me.Class.PropertyDefinition("Font size")
                Dim StoredFontSize As Single = CSng(_CashedFontSizePropertyDefinition.GetValue(Me))
                StoredFontSize *= 10 'To be able to extract different font sizes
                If Me.Environment Is Nothing = False Then
                    ' Example: a stored "1.2" gives 12, and with a TextSizeAdjustment of 1.5 gives
                    ' 18; without an environment the adjustment step is skipped.
                    StoredFontSize *= Me.Environment.TextSizeAdjustment
                End If
                ' CInt rounds half to even, so 12.5 becomes 12; only whole units of the multiplied
                ' size survive in the cache.
                _CashedFontSize = CInt(StoredFontSize)
            End If
            Return _CashedFontSize
        End Get
        Set(ByVal value As Single)
            ' The setter divides by 10 only, so setting 12 writes "1.2". Clearing the definition
            ' reference makes the next get recompute from the stored text.
            value /= 10
            Me.Class.PropertyDefinition("Font size").SetValue(Me, value.ToString)
            _CashedFontSizePropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedFontSize As Integer
    Private _CashedFontSizePropertyDefinition As VeltaNoPropertyDefinition
    ''' <summary>
    ''' A bold Font of the same family and FontSize, built once and disposed by ResetCashedValues;
    ''' it supplies the family and style for header texts.
    ''' </summary>
    Public ReadOnly Property HeaderFont As Font
        Get
            If _CashedHeaderFont Is Nothing Then
                Dim FontStyle As System.Drawing.FontStyle
                FontStyle = New System.Drawing.FontStyle()
                ' The default FontStyle is Regular (zero), so the Or leaves just Bold.
                FontStyle = FontStyle Or FontStyle.Bold
                _CashedHeaderFont = New Font(Me.Font.Name, Me.FontSize, FontStyle)
            End If
            Return _CashedHeaderFont
        End Get
    End Property
    Private _CashedHeaderFont As Font = Nothing
    Private _CashedColumnLineColor As Color
    ''' <summary>
    ''' Cached bounds of the non-background children. A separate flag marks validity because a
    ''' Rectangle cannot be Nothing; ResetCashedValues clears the flag.
    ''' </summary>
    Private ReadOnly Property HeaderDisplayedArea As Rectangle
        Get
            If _HeaderDisplayedAreaCashed = False Then
                _CashedHeaderDisplayedArea = GetHeaderDisplayedArea()
                _HeaderDisplayedAreaCashed = True
            End If
            Return _CashedHeaderDisplayedArea
        End Get
    End Property
    Private _CashedHeaderDisplayedArea As Rectangle
    Private _HeaderDisplayedAreaCashed As Boolean = False
    ''' <summary>
    ''' Sum of the column widths in unscaled block units, widened to the header area's width divided
    ''' by Scale; -1 marks it as stale.
    ''' </summary>
    Private ReadOnly Property Width As Integer
        Get
            If _CashedWidth < 0 Then
                _CashedWidth = 0
                For Each CachedColumn As VeltaNoListBlockColumn In Me.Columns.List
                    _CashedWidth += CachedColumn.Width
                Next
                ' Example: columns of 300 and 500 give 800; a header area 1200 wide at Scale 2
                ' converts to 600, so 800 stays, while a 2000-wide area would raise the width to
                ' 1000.
                If _CashedWidth < CInt(Me.HeaderDisplayedArea.Width / Me.Scale) Then
                    _CashedWidth = CInt(Me.HeaderDisplayedArea.Width / Me.Scale)
                End If
            End If
            Return _CashedWidth
        End Get
    End Property
    Private _CashedWidth As Integer = -1
    ''' <summary>
    ''' The tallest column header height, or 0 when there are no columns; -1 marks it as stale until
    ''' recomputed.
    ''' </summary>
    Public ReadOnly Property HeaderHeight As Integer
        Get
            If _CashedHeaderHeight < 0 Then
                _CashedHeaderHeight = 0
                For Each CachedColumn As VeltaNoListBlockColumn In Me.Columns.List
                    If _CashedHeaderHeight < CachedColumn.HeaderHeight Then
                        _CashedHeaderHeight = CachedColumn.HeaderHeight
                    End If
                Next
            End If
            Return _CashedHeaderHeight
        End Get
    End Property
    Private _CashedHeaderHeight As Integer = -1
    ''' <summary>
    ''' Returns the zero FontStyle value, Regular, which row text and the measuring sample strings
    ''' use.
    ''' </summary>
    Public ReadOnly Property FontStyle As FontStyle
        Get
            If _FontStyleCashed = False Then
                _CashedFontStyle = New System.Drawing.FontStyle()
            End If
            Return _CashedFontStyle
        End Get
    End Property
    Private _CashedFontStyle As FontStyle
    Private _FontStyleCashed As Boolean = False
    ''' <summary>
    ''' A default StringFormat, created once and shared by every AddString call in this class.
    ''' </summary>
    Public ReadOnly Property StringFormat As StringFormat
        Get
            If _StringFormatCashed = False Then
                _CashedStringFormat = New StringFormat()
                _StringFormatCashed = True
            End If
            Return _CashedStringFormat
        End Get
    End Property
    Private _CashedStringFormat As StringFormat
    Private _StringFormatCashed As Boolean = False
    ''' <summary>
    ''' One row per object in this block's slice, in SpecificListedObjects order; that order drives
    ''' row lines, text layout and export.
    ''' </summary>
    Public ReadOnly Property Rows As List(Of VeltaNoListBlockRow)
        Get
            If _CashedRows Is Nothing Then
                _CashedRows = New List(Of VeltaNoListBlockRow)
                'Rows creation based on the object list.
                'Supposes that flat lists are not exceeding 2000 elements lists. Hence, ho more than 2000 rows.
                For Each ListedObject As VeltaNoObject In Me.SpecificListedObjects.List
                    _CashedRows.Add(New VeltaNoListBlockRow(Me, ListedObject))
                Next
            End If
            Return _CashedRows
        End Get
    End Property
    Private _CashedRows As List(Of VeltaNoListBlockRow)
    ''' <summary>
    ''' Runs SetQuery on demand when no result is held and returns the first result. Any exception
    ''' raised in the process yields Nothing, which SpecificListedObjects treats as an empty list.
    ''' </summary>
    Public ReadOnly Property CurrentQueryResult As VeltaNoQueryResult
        Get
            Try
                ' SetQuery exits without a represented work object, which leaves the list empty
                ' and this property Nothing.
                If Me.QueryResults.Count = 0 Then
                    SetQuery()
                End If
                If Me.QueryResults.Count > 0 Then
                    Return Me.QueryResults(0)
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Built once in block coordinates and disposed by ResetCashedValues; drawing and export clone
    ''' it before transforming, so the cached copy keeps its coordinates.
    ''' </summary>
    Private ReadOnly Property RowLinesGraphicsPath As GraphicsPath
        Get
            If _CashedRowLinesGraphicsPath Is Nothing Then
                _CashedRowLinesGraphicsPath = GetRowLinesGraphicsPath()
            End If
            Return _CashedRowLinesGraphicsPath
        End Get
    End Property
    Private _CashedRowLinesGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Same lifetime as the row line path: built on first use, cloned before use, disposed on
    ''' reset.
    ''' </summary>
    Private ReadOnly Property ColumnLinesGraphicsPath As GraphicsPath
        Get
            If _CashedColumnLinesGraphicsPath Is Nothing Then
                _CashedColumnLinesGraphicsPath = GetColumnLinesGraphicsPath()
            End If
            Return _CashedColumnLinesGraphicsPath
        End Get
    End Property
    Private _CashedColumnLinesGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Same lifetime as the other cached paths; it holds header and value outlines for every column
    ''' and row.
    ''' </summary>
    Private ReadOnly Property TextsGraphicsPath As GraphicsPath
        Get
            If _CashedTextsGraphicsPath Is Nothing Then
                _CashedTextsGraphicsPath = GetTextsGraphicsPath()
            End If
            Return _CashedTextsGraphicsPath
        End Get
    End Property
    Private _CashedTextsGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Picks this block's share of the displayed objects. Each block in the SplitWith group takes
    ''' an equal, rounded-up share, in the order of its position in the sorted group.
    ''' </summary>
    Private ReadOnly Property SpecificListedObjects As VeltaNoDictionary
        Get
            If _SpecificListedObjects Is Nothing Then
                _SpecificListedObjects = New VeltaNoDictionary
                If Me.CurrentQueryResult Is Nothing = False Then
                    ' SetDisplayedObjects is called before DisplayedObjects is counted or indexed.
                    Me.CurrentQueryResult.SetDisplayedObjects()
                    ' Ceiling division. Example: 7 objects across 3 blocks gives Floor(7/3) = 2
                    ' plus 1 for the remainder, so 3 per block: indexes 0-2, 3-5 and 6-8, where
                    ' the last block stops after index 6.
                    Dim SpecificGroupObjectsCount As Integer = CInt(Math.Floor(Me.CurrentQueryResult.DisplayedObjects.Count / Me.ListBlockGroup.Count))
                    If Me.CurrentQueryResult.DisplayedObjects.Count Mod Me.ListBlockGroup.Count > 0 Then
                        SpecificGroupObjectsCount += 1
                    End If
                    ' GetListBlockGroup starts the group with this block, so the group count is at
                    ' least 1 and the division above has a divisor.
                    Dim First As Integer = Me.ListBlockGroup.List.IndexOf(Me)
                    Dim FirstObjectIndex As Integer = First * SpecificGroupObjectsCount
                    Dim LastObjectIndex As Integer = FirstObjectIndex + SpecificGroupObjectsCount - 1
                    For ObjectIndex As Integer = FirstObjectIndex To LastObjectIndex
                        ' The last slice may be short, so indexes beyond the final displayed
                        ' object end the loop.
                        If ObjectIndex > Me.CurrentQueryResult.DisplayedObjects.Count - 1 Then
                            Exit For
                        End If
                        _SpecificListedObjects.Add(Me.CurrentQueryResult.DisplayedObjects(False)(ObjectIndex))
                    Next
                End If
            End If
            Return _SpecificListedObjects
        End Get
    End Property
    Private _SpecificListedObjects As VeltaNoDictionary
    ''' <summary>
    ''' Every block reachable through SplitWith links, this one included, sorted by global graphical
    ''' position so that slice order follows the blocks' placement.
    ''' </summary>
    Private ReadOnly Property ListBlockGroup As VeltaNoDictionary
        Get
            If _ListBlockGroup Is Nothing Then
                _ListBlockGroup = Me.GetListBlockGroup()
                _ListBlockGroup = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(_ListBlockGroup)
            End If
            Return _ListBlockGroup
        End Get
    End Property
    Private _ListBlockGroup As VeltaNoDictionary
    Public ReadOnly Property QueryResults As List(Of VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoQueryResultCarrier.QueryResults
        Get
            ' Also read while the base constructor runs, before the field initialiser below.
            If _QueryResults Is Nothing Then _QueryResults = New List(Of VeltaNoQueryResult)
            Return _QueryResults
        End Get
    End Property
    Private _QueryResults As New List(Of VeltaNoQueryResult)
    ''' <summary>
    ''' Fixed at True; assignments are ignored.
    ''' </summary>
    Public Overrides Property RepresentationBlock As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            'Disallowed.
        End Set
    End Property

    ''' <summary>
    ''' Adds an "Add column" item to the "Item creation" section of the "Create/Add" tab, creating
    ''' the template when none is passed.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If
        Dim CreateTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")

        Dim CreateSection As VeltaNoRibbonTabSection = CreateTab.GetOrCreateSection("Item creation")

        ' A large "Add column" button bound to cstCreateListBlockColumn with this block as caller;
        ' ExecuteFunctionCall routes that call back to CreateListBlockColumn.
        CreateSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "AddListBlockColumn", VeltaNoRibbonItem.Sizes.Large, "Add column", Me, cstCreateListBlockColumn, True, False, Nothing, False, "")

        ' The base then adds its own items to the same template, and its result is what is
        ' returned.
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Handles only cstCreateListBlockColumn here; every other function call goes to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstCreateListBlockColumn
                CreateListBlockColumn(RibbonItem)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' The new column is constructed with this block as its parent; the ribbon function call is
    ''' then closed.
    ''' </summary>
    Private Sub CreateListBlockColumn(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim AddedColumn As New VeltaNoListBlockColumn(Me)
        Session.CloseUserFunctionCall(RibbonItem.FunctionCall)
    End Sub

    ''' <summary>
    ''' Answers the "GETCOLUMNS" query with this block's columns and hands any other query to the
    ''' base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim SelectedObjects As New List(Of VeltaNoObject)
        Select Case BaseQuery
            ' The case value is upper-cased, so BaseQuery must already be upper case to match.
            Case "GetColumns".ToUpper
                QueryResult.ResultList = Me.GetColumns
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Copies the columns into a new list in left-to-right order, so callers can change that list
    ''' without touching the cache.
    ''' </summary>
    Private Function GetColumns() As List(Of VeltaNoObject)
        Dim ColumnList As New List(Of VeltaNoObject)
        For Each Column As VeltaNoListBlockColumn In Me.Columns.List
            ColumnList.Add(Column)
        Next
        Return ColumnList
    End Function

    ''' <summary>
    ''' Returns False without touching anything when the base reports this object as already reset
    ''' in the current pass; otherwise it drops every cache and returns True.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        '[JUMP]
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            'Naturally skip the suite
            'Resetting the cash of this object is not necessary since it has already been reset.
            Exit Function
        End If
        ' Every cache below is rebuilt lazily by its getter; the Query, Sort ascending and Sorting
        ' query caches are left in place.
        _CashedColumns = Nothing
        _CashedFontPropertyDefinition = Nothing
        _CashedFontSizePropertyDefinition = Nothing
        _CashedFontColorPropertyDefinition = Nothing
        _HeaderDisplayedAreaCashed = False
        _CashedWidth = -1
        If _CashedFont Is Nothing = False Then
            _CashedFont.Dispose()
            _CashedFont = Nothing
        End If
        If _CashedHeaderFont Is Nothing = False Then
            _CashedHeaderFont.Dispose()
            _CashedHeaderFont = Nothing
        End If
        _CashedHeaderHeight = -1
        _FontStyleCashed = False
        _StringFormatCashed = False
        _CashedRows = Nothing
        ' Removing the query results means the next CurrentQueryResult read re-runs SetQuery, so a
        ' reset also re-executes the query.
        RemoveQueryResults()

        'For ResetChildrenCash parameter.
        For Each ChildrenLink As VeltaNoCompositionLink In MyBase._Children.List
            ' Only column children are reset. They share the AlreadyResetObjects set, so an object
            ' reached twice in the same pass is reset once.
            Dim LoopedColumn As VeltaNoListBlockColumn = TryCast(ChildrenLink.Child, VeltaNoListBlockColumn)
            If LoopedColumn Is Nothing = False Then
                LoopedColumn.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects)
            End If
        Next

        ' The three paths hold GDI+ resources, so they are disposed rather than just dropped.
        If _CashedRowLinesGraphicsPath Is Nothing = False Then
            _CashedRowLinesGraphicsPath.Dispose()
            _CashedRowLinesGraphicsPath = Nothing
        End If
        If _CashedColumnLinesGraphicsPath Is Nothing = False Then
            _CashedColumnLinesGraphicsPath.Dispose()
            _CashedColumnLinesGraphicsPath = Nothing
        End If
        If _CashedTextsGraphicsPath Is Nothing = False Then
            _CashedTextsGraphicsPath.Dispose()
            _CashedTextsGraphicsPath = Nothing
        End If
        ' The slice is recomputed on the next Rows read, using the freshly rebuilt query result
        ' and group.
        _SpecificListedObjects = Nothing

        'The way the cash is alterred when value update maid it necessary to reset cash here. Resetting the block group will set the entire block group.
        _ListBlockGroup = Nothing
        Return True
    End Function

    ''' <summary>
    ''' A child added to this block may be a column, so the column list is rebuilt on next read.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        _CashedColumns = Nothing
    End Sub

    ''' <summary>
    ''' Removing a child may remove a column, so the column list is rebuilt on next read.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        _CashedColumns = Nothing
    End Sub

    ''' <summary>
    ''' Starts from the header area, widens it to the scaled column width, and extends it upward in
    ''' Y by one first-column height.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim Area As Rectangle

        Area = Me.GetHeaderDisplayedArea

        'Adapts the displayed area so that output tests are shown completly.
        If Area.Width < CInt(Me.Width * Me.Scale) Then
            ' Example: a header area 600 wide with Width 800 at Scale 1 becomes 800 wide.
            Area.Width = CInt(Me.Width * Me.Scale)
        End If

        If Me.Columns.Count > 0 Then
            'Just add a line so that the first line is set back into the DisplayedArea boundaries.
            Dim FirstColumn As VeltaNoListBlockColumn = Me.Columns.List(0)
            ' Height grows and Y falls by the same amount, so the area extends toward negative Y.
            ' For a first-column height of 50 at Scale 1, Y=-100 and Height=100 become Y=-150 and
            ' Height=150.
            Area.Height += CInt(FirstColumn.Height * Me.Scale)
            Area.Y -= CInt(FirstColumn.Height * Me.Scale)
        End If
        Return Area
    End Function

    ''' <summary>
    ''' Union of the bounds of the non-background children, each placed in this block's frame.
    ''' </summary>
    Private Function GetHeaderDisplayedArea() As Rectangle
        'Instaltiates start values.
        Dim AreaLeft As Integer
        ' AreaBottom ends up holding the smallest Y and AreaTop the largest, so the Height
        ' computed below is not negative.
        Dim AreaRight As Integer
        Dim AreaBottom As Integer
        Dim AreaTop As Integer
        'Set to detect if a the first area limit was set.
        Dim FirstObjectLimitIsSet As Boolean = False

        ' Each non-background child's path is cloned, placed with its own context position, angle
        ' and scale, and measured.
        For Each SubObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            Dim LoopedTextObject As VeltaNoTextObject = TryCast(SubObject, VeltaNoTextObject)
            If SubObject.IsBackgroundObject = False Then
                Dim SubObjectGraphicalContext As VeltaNoDictionary = SubObject.GetNaturalGraphicalContext(Me)
                Dim ContextPosition As Point = SubObject.GetContextPosition(SubObjectGraphicalContext, True, 0)
                Dim DereferencingPath As New VeltaNoDictionary
                DereferencingPath.Add(Me)
                Dim ContextAngle As Integer = SubObject.GetContextAngle(SubObjectGraphicalContext, True, False)
                Dim ContextScale As Single = SubObject.GetContextScale(SubObjectGraphicalContext, False)
                ' The clone keeps the child's own ObjectPath untouched; only the transformed copy
                ' is measured and then disposed.
                Dim ScaledAndTranslatedPath As GraphicsPath = SubObject.GetScaledAndTranslatedPath(CType(SubObject.ObjectPath(Me).Clone, GraphicsPath), ContextScale, 1, ContextAngle, ContextPosition, Nothing)
                Dim PathLimit As RectangleF = ScaledAndTranslatedPath.GetBounds()
                ScaledAndTranslatedPath.Dispose()

                Dim LocationPoint As New Point(CInt(PathLimit.X), CInt(PathLimit.Y))
                Dim OppositePoint As New Point(CInt(PathLimit.Right), CInt(PathLimit.Bottom))
                ' The first measured child sets all four limits unconditionally; later children
                ' only extend them.
                If AreaLeft > LocationPoint.X Or FirstObjectLimitIsSet = False Then
                    AreaLeft = LocationPoint.X
                End If
                If AreaRight < OppositePoint.X Or FirstObjectLimitIsSet = False Then
                    AreaRight = OppositePoint.X
                End If
                If AreaBottom > LocationPoint.Y Or FirstObjectLimitIsSet = False Then
                    AreaBottom = LocationPoint.Y
                End If
                If AreaTop < OppositePoint.Y Or FirstObjectLimitIsSet = False Then
                    AreaTop = OppositePoint.Y
                End If
                FirstObjectLimitIsSet = True
            End If
        Next
        Dim Area As New Rectangle
        Area.X = AreaLeft
        Area.Y = AreaBottom
        Area.Width = AreaRight - AreaLeft
        Area.Height = AreaTop - AreaBottom
        ' With no measured children all limits stay 0, and each zero extent becomes cstTextYOffSet
        ' wide or high and starts 50 units lower.
        If Area.Height = 0 Then
            Area.Height = cstTextYOffSet
            Area.Y -= 50
        End If
        If Area.Width = 0 Then
            Area.Width = cstTextYOffSet
            Area.X -= 50
        End If

        Return Area
    End Function

    ''' <remarks>When a block is unlinked using this, linked stuff is reset to NOTHING for concerned links
    ''' including the RepresentedWorkObject </remarks>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' Runs before the base delete, while this block's SplitWith links can still be read.
        RemoveFromListBlockGroup()
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        If Me.QueryResults.Count > 0 Then
            RemoveQueryResults()
        End If
    End Sub

    ''' <summary>
    ''' In groups of three or more blocks, links this block's first SplitWith neighbour to each of
    ''' its other neighbours.
    ''' </summary>
    Private Sub RemoveFromListBlockGroup()
        ' Groups of one or two blocks are left as they are.
        If ListBlockGroup.Count <= 2 Then
            Exit Sub
        End If
        Dim SplitWith As VeltaNoDictionary = LinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "SplitWith")
        ' A block with a single SplitWith neighbour links nothing.
        If SplitWith.Count = 1 Then
            Exit Sub
        End If
        Dim MainListBlock As VeltaNoListBlock = TryCast(SplitWith.List(0), VeltaNoListBlock)
        ' Neighbour 0 becomes the hub that the remaining neighbours are linked to.
        For LinkedListBlockIndex As Integer = 1 To SplitWith.Count - 1
            Dim LinkedListBlock As VeltaNoListBlock = SplitWith.List(LinkedListBlockIndex)
            MainListBlock.LinkWith(LinkedListBlock, "SplitWith")
        Next
    End Sub

    ''' <summary>
    ''' Height of the tallest value path for this row across all columns; it is 0 when the row is
    ''' Nothing or no column has a path for it.
    ''' </summary>
    Public Function GetTallestTextValue(ByVal SourceRow As VeltaNoListBlockRow) As Integer
        Dim TallestTextValue As Integer = 0
        If SourceRow Is Nothing Then
            Return 0
        End If
        For Each VeltaNoListBlockColumn As VeltaNoListBlockColumn In Me.Columns.List
            If VeltaNoListBlockColumn.TextValuesGraphicsPaths.ContainsKey(SourceRow) Then
                ' GetBounds gives a Single height, which is converted to Integer here.
                Dim LoopedHeight As Integer = VeltaNoListBlockColumn.TextValuesGraphicsPaths(SourceRow).GetBounds.Height
                If LoopedHeight > TallestTextValue Then
                    TallestTextValue = LoopedHeight
                End If
            End If
        Next
        Return TallestTextValue
    End Function

    ''' <remarks>When query result is emptied, it can still be fed again with a new SetQuery() 
    ''' because its base list is dynamically synchronized. However, the DisplayedObjects is no more 
    ''' Even though it is no more linked to te listblock object, it has to be set on it to released the listed objects.
    '''already released the OwnerListBock list. It is reset with the query result re-use through Me.SetQuery() </remarks>
    Private Sub SetQuery()
        ' Results held so far are removed first, so at most the new result is held afterwards.
        If _QueryResults.Count > 0 Then
            RemoveQueryResults()
        End If

        ' Without a represented work object the list stays empty, and CurrentQueryResult returns
        ' Nothing.
        If Me.RepresentedWorkObject Is Nothing Then
            Exit Sub
        End If

        Dim QueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
        ' The owner is set before ExecuteQuery, and the query text comes from the cached Query
        ' property.
        QueryResult.Owner = Me.RepresentedWorkObject
        QueryResult = Me.RepresentedWorkObject.ExecuteQuery(Me.Query, QueryResult)

        ' SetQueryResults also makes this block the result's carrier, which is how later requeries
        ' find it.
        Me.SetQueryResults(QueryResult)

        ' Sorting happens only for a non-blank sorting query; SortAscending is copied onto the
        ' result before the sort, so the direction takes effect.
        If Me.SortingQuery.Trim <> "" Then
            Me.CurrentQueryResult.SortAscending = Me.SortAscending
            Me.CurrentQueryResult.SortResultList(Me.SortingQuery)
        End If
    End Sub

    ''' <summary>
    ''' Horizontal lines from the displayed area's left edge to its right edge: one at Y=0, one
    ''' below the header, then one below each row except the last. Each line is its own figure.
    ''' </summary>
    Private Function GetRowLinesGraphicsPath() As GraphicsPath
        Dim RowLinesGraphicsPath As New GraphicsPath
        Dim ColumnLeftLimit As Integer = Me.DisplayedArea.Left
        Dim ColumnRightLimit As Integer = Me.DisplayedArea.Right
        'Initializes the Y to the topside of the column area.
        Dim Y As Integer = 0
        RowLinesGraphicsPath.AddLine(New Point(ColumnLeftLimit, Y), New Point(ColumnRightLimit, Y))
        ' Heights are multiplied by Scale here. Example: a header of 200 and rows of 100 and 150
        ' at Scale 1 give lines at 0, -200 and -300; the bottom edge at -450 gets no line.
        Y -= CInt(Me.HeaderHeight * Me.Scale)
        For Each Row As VeltaNoListBlockRow In Me.Rows
            'Close previous figure.
            RowLinesGraphicsPath.StartFigure()
            ' StartFigure keeps each line separate, so the export helpers can read the points in
            ' pairs.
            RowLinesGraphicsPath.AddLine(New Point(ColumnLeftLimit, Y), New Point(ColumnRightLimit, Y))
            Y -= CInt(Row.Height * Me.Scale)
        Next
        Return RowLinesGraphicsPath
    End Function

    ''' <summary>
    ''' Vertical lines at the cumulative scaled column widths, running from Y=0 to the displayed
    ''' area's top (its smallest Y). Fewer than two columns give an empty path.
    ''' </summary>
    Private Function GetColumnLinesGraphicsPath() As GraphicsPath
        Dim ColumnLinesGraphicsPath As New GraphicsPath
        If Me.Columns.Count < 2 Then
            Return ColumnLinesGraphicsPath
        End If
        Dim RowTopLimit As Integer = 0
        ' DisplayedArea.Top is the smallest Y of the area, so each line spans from the top edge
        ' down past the header and rows.
        Dim RowBottomLimit As Integer = Me.DisplayedArea.Top
        'The initial X is the beginning of the row.
        Dim X As Integer = 0
        '-2 to exclude the last (right) column line.
        For ColumnIndex As Integer = 0 To Me.Columns.Count - 2
            'Columns ends with a column line, rows with a row line but possibly not the last one.
            Dim LoopedColumn As VeltaNoListBlockColumn = Me.Columns.List(ColumnIndex)
            ' Example: widths 300, 500 and 200 at Scale 1 give lines at X=300 and X=800; the outer
            ' right edge gets no line.
            X += CInt(LoopedColumn.Width * Me.Scale)
            ColumnLinesGraphicsPath.StartFigure()
            ColumnLinesGraphicsPath.AddLine(New Point(X, RowTopLimit), New Point(X, RowBottomLimit))
        Next
        Return ColumnLinesGraphicsPath
    End Function

    ''' <summary>
    ''' Builds the text outlines column by column: the header text, then each row's cached value
    ''' path, each flipped vertically and moved into place. Coordinates here are unscaled block
    ''' units; DrawInnerTexts applies the context scale.
    ''' </summary>
    Private Function GetTextsGraphicsPath() As GraphicsPath
        Dim TextsGraphicsPath As New GraphicsPath
        Dim GraphicsPathHeight As Integer
        Dim GraphicsPathWidth As Integer
        Dim Y As Integer = cstTextYOffSet
        Dim X As Integer = cstTextXOffSet

        For Each LoopedColumn As VeltaNoListBlockColumn In Me.Columns.List
            Dim SampleGraphicsPath As New GraphicsPath
            ' A "TEST" sample string measures the line height for this font, so every header in
            ' the block gets the same vertical offset whatever its text.
            SampleGraphicsPath.AddString("TEST", Me.Font, Me.FontStyle, Me.FontSize, New Point(), Me.StringFormat)
            GraphicsPathHeight = SampleGraphicsPath.GetBounds.Height + 100
            Dim GraphicsPath As New GraphicsPath
            GraphicsPath.AddString(LoopedColumn.HeaderText, Me.HeaderFont.FontFamily, Me.HeaderFont.Style, Me.FontSize, New Point(), Me.StringFormat)
            ' The matrix (1, 0, 0, -1, 0, h) mirrors the text vertically about the sample height,
            ' matching this block's frame where Y decreases downward.
            Dim GraphicsPathVerticalSymetry As New System.Drawing.Drawing2D.Matrix(1, 0, 0, -1, 0, SampleGraphicsPath.GetBounds.Height)
            GraphicsPath.Transform(GraphicsPathVerticalSymetry)
            GraphicsPathVerticalSymetry.Dispose()
            SampleGraphicsPath.Dispose()
            Dim TranslationMatrix As New Drawing2D.Matrix
            ' Places the text at the column's X, below the current Y by the measured height plus
            ' cstTextYOffSet.
            TranslationMatrix.Translate(X, Y - GraphicsPathHeight - cstTextYOffSet)
            GraphicsPath.Transform(TranslationMatrix)
            TranslationMatrix.Dispose()

            ' Empty text gives a path with no points, and it is skipped instead of added.
            If GraphicsPath.PathData.Points.Count > 0 Then
                TextsGraphicsPath.AddPath(GraphicsPath, False)
            End If
            GraphicsPath.Dispose()

            Y -= Me.HeaderHeight
            For Each Row As VeltaNoListBlockRow In Me.Rows
                SampleGraphicsPath = New GraphicsPath
                SampleGraphicsPath.AddString("TEST", Me.Font, Me.FontStyle, Me.FontSize, New Point(), Me.StringFormat)
                ' The division binds first, so the row margin is 50, against 100 for the header.
                GraphicsPathHeight = SampleGraphicsPath.GetBounds.Height + 100 / 2
                If LoopedColumn.TextValuesGraphicsPaths.ContainsKey(Row) = True Then
                    ' The column's cached value path is cloned, so the column keeps its
                    ' untransformed copy. A row with no path for this column still advances Y
                    ' below.
                    GraphicsPath = CType(LoopedColumn.TextValuesGraphicsPaths(Row).Clone, GraphicsPath)
                    GraphicsPathVerticalSymetry = New System.Drawing.Drawing2D.Matrix(1, 0, 0, -1, 0, SampleGraphicsPath.GetBounds.Height)
                    GraphicsPath.Transform(GraphicsPathVerticalSymetry)
                    GraphicsPathVerticalSymetry.Dispose()
                    SampleGraphicsPath.Dispose()
                    TranslationMatrix = New Drawing2D.Matrix
                    TranslationMatrix.Translate(X, Y - GraphicsPathHeight - cstTextYOffSet)
                    GraphicsPath.Transform(TranslationMatrix)
                    TranslationMatrix.Dispose()

                    If GraphicsPath.PathData.Points.Count > 0 Then
                        TextsGraphicsPath.AddPath(GraphicsPath, False)
                    End If
                    GraphicsPath.Dispose()
                Else
                    SampleGraphicsPath.Dispose()
                End If
                ' Row.Height and HeaderHeight are subtracted unscaled, matching the unscaled
                ' column widths added to X.
                Y -= Row.Height
            Next
            ' X moves one column right, and Y returns to the top for the next column.
            X += LoopedColumn.Width
            Y = cstTextYOffSet
        Next
        Return TextsGraphicsPath
    End Function

    ''' <summary>
    ''' Nothing is drawn for hidden blocks, blocks still being created, or non-printable blocks
    ''' during print. Otherwise the base drawing comes first, then row lines, column lines, and the
    ''' texts on top.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        If Me.Displayed = False Then
            'Object set to be no more displayed.
            Exit Sub
        End If
        If Me.InCreation Then
            Exit Sub
        End If
        If Me.Printable = False AndAlso VeltaNoGlobalStuff.DrawForPrint = True Then
            'Not printable.
            Exit Sub
        End If
        ' Drawing order sets the layering: the base output lies under the grid lines and texts.
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Me.DrawRowLines(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Me.DrawColumnLines(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Me.DrawInnerTexts(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
    End Sub

    ''' <summary>
    ''' Draws the cached row lines. The path is zoomed, rotated to the context angle, moved to the
    ''' context position offset by SourcePosition, and then shifted by the margin offset.
    ''' </summary>
    Private Sub DrawRowLines(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' A clone is transformed, so the cached path keeps its block coordinates.
        Dim DisplayedPath As GraphicsPath = CType(Me.RowLinesGraphicsPath.Clone, GraphicsPath)
        Dim ContextAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
        ContextPosition.Offset(SourcePosition)
        Dim ContextScale As Single
        Me.GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        Dim CentroidDerivationX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim CentroidDerivationY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim CentroidDerivation As New Point(CentroidDerivationX, CentroidDerivationY)
        ' The row line coordinates already include Scale, so only ZoomRatio is applied here, with
        ' DrawingAreaOffSet divided by the zoom as the centroid shift.
        Dim ResultingPath As GraphicsPath = GetScaledAndTranslatedPath(DisplayedPath, ZoomRatio, ZoomRatio, ContextAngle, ContextPosition, CentroidDerivation)
        ' The margin offset is applied last, scaled by the zoom times the scale of the first
        ' element in the context.
        ResultingPath = GetPathOffSetted(ResultingPath, ZoomRatio * GraphicalElement.Scale, MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio), ResultingPath)
        ResultingPath.Dispose()
    End Sub

    ''' <summary>
    ''' Same transformation chain as DrawRowLines, applied to the cached column line path and
    ''' stroked with the contour pen.
    ''' </summary>
    Private Sub DrawColumnLines(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DisplayedPath As GraphicsPath = CType(Me.ColumnLinesGraphicsPath.Clone, GraphicsPath)
        Dim ContextAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
        ContextPosition.Offset(SourcePosition)
        Dim ContextScale As Single
        Me.GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        Dim CentroidDerivationX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim CentroidDerivationY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim CentroidDerivation As New Point(CentroidDerivationX, CentroidDerivationY)
        Dim ResultingPath As GraphicsPath = GetScaledAndTranslatedPath(DisplayedPath, ZoomRatio, ZoomRatio, ContextAngle, ContextPosition, CentroidDerivation)
        ResultingPath = GetPathOffSetted(ResultingPath, ZoomRatio * GraphicalElement.Scale, MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio), ResultingPath)
        ResultingPath.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the cached text outlines with FontColor, which is black when printing to monochrome.
    ''' </summary>
    Private Sub DrawInnerTexts(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DisplayedPath As GraphicsPath = CType(Me.TextsGraphicsPath.Clone, GraphicsPath)
        Dim ContextAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
        ContextPosition.Offset(SourcePosition)
        Dim ContextScale As Single
        Me.GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        Dim CentroidDerivationX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim CentroidDerivationY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim CentroidDerivation As New Point(CentroidDerivationX, CentroidDerivationY)
        ' The text path is built unscaled, so ContextScale is applied here, unlike the two line
        ' paths, which already include Scale.
        Dim ResultingPath As GraphicsPath = GetScaledAndTranslatedPath(DisplayedPath, ContextScale, ZoomRatio, ContextAngle, ContextPosition, CentroidDerivation)
        ResultingPath = GetPathOffSetted(ResultingPath, ZoomRatio * GraphicalElement.Scale, MarginOffSet)
        ' The brush is disposed by Using, and the transformed path is disposed inside that block.
        Using SolidBrush As New SolidBrush(Me.FontColor)
            GraphicalDisplayGraphics.FillPath(SolidBrush, ResultingPath)
            ResultingPath.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Highlighting draws nothing for this block.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
    End Sub

    ''' <summary>
    ''' Places this block on the session clipboard, passing the two flags through.
    ''' </summary>
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        'Copies itself only as list.
        Session.ClipBoard.Copy(Me, , ClearCopiedObjectList, ForceCTRLPressed)
    End Sub

    ''' <summary>
    ''' A main-editor UI gets its list block explorer. Any other UI gets the generic explorer on
    ''' CorrespondingExplorableObject, opened at PropertyName.
    ''' </summary>
    Public Overrides Sub Explore(Optional ByVal PropertyName As String = "")
        Dim UI As VeltaNoInterfaces.IVeltaNoMainEditor = TryCast(Session.ActiveUI, VeltaNoInterfaces.IVeltaNoMainEditor)

        '[JUMP]
        If UI IsNot Nothing Then
            UI.ExploreListBlock(Me)
            Exit Sub
        End If

        Session.ActiveUI.ShowExplorer(Me.CorrespondingExplorableObject, , VeltaNoInterfaces.TreeViewSetups.DefaultTreeView, PropertyName)
    End Sub

    ''' <summary>
    ''' Goes straight to the base Explore, bypassing the list block explorer chosen above.
    ''' </summary>
    Public Sub ExploreForcedOnItself()
        MyBase.Explore()
    End Sub

    ''' <summary>
    ''' Matches the changed definition by reference against the cached ones. A definition whose
    ''' cache is currently Nothing never matches, so only cached properties react.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        Select Case True
            ' A Query change drops the cached text and re-runs the query at once.
            Case ReferencePropertyDefinition Is _CashedQueryPropertyDefinition
                _CashedQueryPropertyDefinition = Nothing
                SetQuery()
            Case ReferencePropertyDefinition Is _CashedSortingQueryPropertyDefinition
                _CashedSortingQueryPropertyDefinition = Nothing
            Case ReferencePropertyDefinition Is _CashedSortAscendingPropertyDefinition
                _CashedSortAscendingPropertyDefinition = Nothing
                'When changed, ReferencePropertyDefinition.RaiseEvent_ObjectValueChanged is called
                'and the cashed SortAscending variable is automatically set.
        End Select
    End Sub

    ''' <summary>
    ''' Copies this block, pastes the copy into ParentGraphicalObject, and gives it the same work
    ''' object and the given position. It then joins the copy by a SplitWith link and resets the
    ''' whole group, so the slices are recomputed.
    ''' </summary>
    Public Sub Split(ByVal ParentGraphicalObject As VeltaNoGraphicalObject, ByVal ReferencePosition As Point)
        ' The clipboard is cleared before the copy and again after the paste, so only this block
        ' is pasted and nothing is left behind.
        Session.ClipBoard.Clear()
        Me.Copy()
        Dim PastedObjects As List(Of VeltaNoObject) = ParentGraphicalObject.Paste(True)
        Session.ClipBoard.Clear()
        If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then
            Exit Sub
        End If
        Dim PastedListBlock As VeltaNoListBlock = TryCast(PastedObjects(0), VeltaNoListBlock)
        ' Only a valid list block pasted first in the list is linked; any other outcome leaves the
        ' paste without a link.
        If PastedListBlock Is Nothing = False AndAlso PastedListBlock.IsValid Then
            PastedListBlock.RepresentedWorkObject = Me.RepresentedWorkObject
            PastedListBlock.StoredPosition = ReferencePosition
            LinkWith(PastedListBlock, "SplitWith")
            Dim AlreadyResetSetSplitWith As New HashSet(Of String)
            ' Each block in the group is reset with one shared set, so none is reset twice; each
            ' reset also drops that block's cached group and slice.
            For Each LoopedListBlock As VeltaNoListBlock In Me.ListBlockGroup.List
                LoopedListBlock.ResetCashedValues(True, AlreadyResetSetSplitWith)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk over SplitWith links that collects every reachable list block, this one
    ''' first.
    ''' </summary>
    Public Function GetListBlockGroup(Optional ByVal ListedListBlocks As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If ListedListBlocks Is Nothing Then
            ListedListBlocks = New VeltaNoDictionary
        End If

        ListedListBlocks.Add(Me)
        For Each LinkedObject As VeltaNoObject In Me.LinkedObjects(, "SplitWith").List
            Dim LinkedListBlock As VeltaNoListBlock = TryCast(LinkedObject, VeltaNoListBlock)
            If LinkedListBlock Is Nothing = False Then
                ' IDs already collected are skipped, which stops cycles. Example: with links A-B
                ' and B-C, a walk from A collects A, then B, then C, and B does not revisit A.
                If ListedListBlocks.ContainsKey(LinkedListBlock.ID) = False Then
                    ListedListBlocks = LinkedListBlock.GetListBlockGroup(ListedListBlocks)
                End If
            End If
        Next
        Return ListedListBlocks
    End Function

    ''' <summary>
    ''' While one column is being resized, draws only that column's rectangle, highlighted and
    ''' outlined, and its resize handle. Otherwise it draws the base selection and, when the mouse
    ''' is not moving, every column's resize handle.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        Dim HandledColumn As VeltaNoListBlockColumn = Me.GetColumnBeingResized()
        ' The column being resized is the one whose handle matches
        ' Session.SelectedListBlockColumnResizeHandle.
        If HandledColumn Is Nothing = False Then
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim DisplayedPath As New GraphicsPath
            DisplayedPath.AddRectangle(HandledColumn.GetColumnRectangle)
            Dim ContextScale As Single
            Me.GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
            Dim ContextAngle As Integer = Me.GetContextAngle(Context, False, False)
            Dim CentroidDerivationX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim CentroidDerivationY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim CentroidDerivation As New Point(CentroidDerivationX, CentroidDerivationY)
            Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
            Dim ResultingPath As GraphicsPath = GetScaledAndTranslatedPath(DisplayedPath, ContextScale, ZoomRatio, ContextAngle, ContextPosition, CentroidDerivation)
            ResultingPath = GetPathOffSetted(ResultingPath, ZoomRatio * GraphicalElement.Scale, MarginOffSet)
            Dim SelectionBrush As SolidBrush = Me.HighlightedBrush(BackColor)
            GraphicalDisplayGraphics.FillPath(SelectionBrush, ResultingPath)
            GraphicalDisplayGraphics.DrawPath(SelectedContourPen(BackColor, ZoomRatio), ResultingPath)
            ResultingPath.Dispose()
            '<NOTED_AXES_COLUMN_RESIZING_ABILITY>
            'Handles the ColumnAxis resize handle and the column resize handle.
            HandledColumn.DrawColumnResizeHandle(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        Else
            MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
            ' An empty MouseDelta means no drag is in progress; the column handles are drawn only
            ' then.
            If VeltaNoGlobalStuff.MouseDelta.IsEmpty Then
                '<NOTED_AXES_COLUMN_RESIZING_ABILITY>
                'Handles the ColumnAxis resize handle and the column resize handle.
                For Each Column As VeltaNoListBlockColumn In Me.Columns.List
                    Column.DrawColumnResizeHandle(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any work object accepts this block as a paste target; other targets are decided by the base.
    ''' </summary>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As VeltaNoObject.AllowAsChildStatuses
        Dim ObjectToPasteOnAsWorkObject As VeltaNoWorkObject = TryCast(ObjectToPasteOn, VeltaNoWorkObject)

        Select Case True
            Case ObjectToPasteOnAsWorkObject IsNot Nothing
                Return VeltaNoObject.AllowAsChildStatuses.Allow
            Case Else
                Return MyBase.CanPasteOn(ObjectToPasteOn)
        End Select
    End Function

    ''' <summary>
    ''' Matches each column's handle by reference against the session's selected resize handle;
    ''' Nothing means no column is being resized.
    ''' </summary>
    Private Function GetColumnBeingResized() As VeltaNoListBlockColumn
        For Each Column As VeltaNoListBlockColumn In Me.Columns.List
            If Session.SelectedListBlockColumnResizeHandle Is Column.ResizeHandle Then
                Return Column
            End If
        Next
        Return Nothing
    End Function

    'Same removal overrides as in VeltaNoTextObject.
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        ' A non-printable block returns the list it received unchanged, which may be Nothing.
        If Me.Printable = False Then
            'Discard the object of the exported list objects.
            Return AlreadyExportedObjects
        End If
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If
        ' Exceptions from any of the three helpers are swallowed. Whatever they added before
        ' failing stays in the list, and the base export still runs.
        Try
            'Polyline automatically handled.
            AlreadyExportedObjects = GetExportedColumnLineObjects(GraphicalContext, AlreadyExportedObjects)
            ' Export order is column lines, row lines, then texts, followed by the base export.
            AlreadyExportedObjects = GetExportedRowLineObjects(GraphicalContext, AlreadyExportedObjects)
            AlreadyExportedObjects = GetExportedTextObjects(GraphicalContext, AlreadyExportedObjects)
        Catch ex As Exception

        End Try
        ' The base receives the list with this block's lines and texts already added.
        Return MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)
    End Function

    ''' <summary>
    ''' Exports each column line as a two-point polyline at zoom 1, using the contour pen's color
    ''' and width and the block's contour line style.
    ''' </summary>
    Private Function GetExportedColumnLineObjects(ByVal Context As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        ' Export works at zoom 1 with no drawing-area offset or margin offset.
        Const ZoomRatio As Single = 1
        Const ConsiderScale As Boolean = True
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        Dim DisplayedPath As GraphicsPath = CType(Me.ColumnLinesGraphicsPath.Clone, GraphicsPath)
        Dim ContextAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
        Dim ContextScale As Single
        Me.GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        ' The line path already includes Scale, so only the zoom of 1 is applied before placement.
        Dim ResultingPath As GraphicsPath = GetScaledAndTranslatedPath(DisplayedPath, ZoomRatio, ZoomRatio, ContextAngle, ContextPosition, Nothing)
        ResultingPath = GetPathOffSetted(ResultingPath, ZoomRatio * GraphicalElement.Scale, Nothing)
        Dim LoopLimit As Integer = ResultingPath.PathPoints.Count - 1
        ' Reading points in pairs relies on each figure holding exactly two points. Example: three
        ' columns give two lines, four points, and pairs starting at indexes 0 and 2.
        For PointIndex As Integer = 0 To LoopLimit Step 2
            Dim LoopedLocationPoint As PointF = ResultingPath.PathPoints(PointIndex)
            Dim LoopedOppositePoint As PointF = ResultingPath.PathPoints(PointIndex + 1)
            Dim LoopedPointList As New Generic.List(Of Point)
            LoopedPointList.Add(New Point(CInt(LoopedLocationPoint.X), CInt(LoopedLocationPoint.Y)))
            LoopedPointList.Add(New Point(CInt(LoopedOppositePoint.X), CInt(LoopedOppositePoint.Y)))
            ' AlreadyExportedObjects must not be Nothing here; GetExportedObjects creates the
            ' list before this runs.
            AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(LoopedPointList, ContourPen(ZoomRatio).Color, ContourPen(ZoomRatio).Width, Me.ContourLineStyle, False, False, Color.White))
        Next
        ResultingPath.Dispose()
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Same pairing of points as the column line export, applied to the row line path.
    ''' </summary>
    Private Function GetExportedRowLineObjects(ByVal Context As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        Const ZoomRatio As Single = 1
        Const ConsiderScale As Boolean = True
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        Dim DisplayedPath As GraphicsPath = CType(Me.RowLinesGraphicsPath.Clone, GraphicsPath)
        Dim ContextAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
        Dim ContextScale As Single
        Me.GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        Dim ResultingPath As GraphicsPath = GetScaledAndTranslatedPath(DisplayedPath, ZoomRatio, ZoomRatio, ContextAngle, ContextPosition, Nothing)
        ResultingPath = GetPathOffSetted(ResultingPath, ZoomRatio * GraphicalElement.Scale, Nothing)
        Dim LoopLimit As Integer = ResultingPath.PathPoints.Count - 1
        For PointIndex As Integer = 0 To LoopLimit Step 2
            Dim LoopedLocationPoint As PointF = ResultingPath.PathPoints(PointIndex)
            Dim LoopedOppositePoint As PointF = ResultingPath.PathPoints(PointIndex + 1)
            Dim LoopedPointList As New Generic.List(Of Point)
            LoopedPointList.Add(New Point(CInt(LoopedLocationPoint.X), CInt(LoopedLocationPoint.Y)))
            LoopedPointList.Add(New Point(CInt(LoopedOppositePoint.X), CInt(LoopedOppositePoint.Y)))
            AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(LoopedPointList, ContourPen(ZoomRatio).Color, ContourPen(ZoomRatio).Width, Me.ContourLineStyle, False, False, Color.White))
        Next
        ResultingPath.Dispose()
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Exports every header and cell as a positioned text object, one column at a time, scaling
    ''' sizes and positions by the block's context scale.
    ''' </summary>
    Private Function GetExportedTextObjects(ByVal Context As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If
        Dim Y As Integer = cstTextYOffSet
        Dim X As Integer = cstTextXOffSet
        ' BaseScale multiplies the sample font size, the margins, the row Y and each column width.
        Dim BaseScale As Single = Me.GetContextScale(Context, False)
        Dim ContextPosition As Point = Me.GetContextPosition(Context, False, 0)
        Dim GraphicsPathHeight As Integer

        For Each LoopedColumn As VeltaNoListBlockColumn In Me.Columns.List
            Dim SampleGraphicsPath As New GraphicsPath
            SampleGraphicsPath.AddString("TEST", Me.Font, Me.FontStyle, Me.FontSize * BaseScale, New Point(), Me.StringFormat)
            ' The header margin is 100 × BaseScale, rounded with CInt.
            GraphicsPathHeight = CInt(SampleGraphicsPath.GetBounds.Height + CInt(100 * BaseScale))
            Dim PointLocation As New Point(X, Y - GraphicsPathHeight - CInt(100 * BaseScale))
            PointLocation.Offset(ContextPosition)

            Dim LoopedPointList As New Generic.List(Of Point)
            LoopedPointList.Add(PointLocation)
            ' Headers are exported in the header font's family with the bold flag set; the size is
            ' FontSize × 10 × BaseScale, for example 120 for a FontSize of 12 at scale 1.
            AlreadyExportedObjects.Add(New VeltaNoExportedTextObject(LoopedPointList, LoopedColumn.HeaderText, Me.HeaderFont.FontFamily.Name, CInt(Me.FontSize * 10 * BaseScale), Me.Angle, VeltaNoTextObject.TextAlignments.Left, Me.FontColor, True, False, False, False))

            Y -= Me.HeaderHeight
            For Each Row As VeltaNoListBlockRow In Me.Rows
                SampleGraphicsPath = New GraphicsPath
                SampleGraphicsPath.AddString("TEST", Me.Font, Me.FontStyle, Me.FontSize * BaseScale, New Point(), Me.StringFormat)
                GraphicsPathHeight = CInt(SampleGraphicsPath.GetBounds.Height + 100 * BaseScale / 2)
                SampleGraphicsPath.Dispose()
                ' For rows, the running Y is scaled by BaseScale before the measured height and
                ' the 100 × BaseScale margin are subtracted.
                PointLocation = New Point(X, CInt(Y * BaseScale) - GraphicsPathHeight - CInt(100 * BaseScale))
                PointLocation.Offset(ContextPosition)
                LoopedPointList = New Generic.List(Of Point)
                LoopedPointList.Add(PointLocation)
                ' The cell text comes from the column's TextValues for this row, in the regular
                ' font family with the bold flag cleared.
                AlreadyExportedObjects.Add(New VeltaNoExportedTextObject(LoopedPointList, LoopedColumn.TextValues(Row), Me.Font.Name, CInt(Me.FontSize * 10 * BaseScale), Me.Angle, VeltaNoTextObject.TextAlignments.Left, Me.FontColor, False, False, False, False))
                Y -= Row.Height
            Next
            ' X advances by the scaled column width, and Y returns to the top for the next column.
            X += CInt(LoopedColumn.Width * BaseScale)
            Y = cstTextYOffSet
        Next
        Return AlreadyExportedObjects
    End Function

    Public Overrides Function GetSecondaryObjectsToCopy() As VeltaNoDictionary
        '[JUMP]
        'Same behavior as in VeltaNoGraphicalObject 
        'Backgroung objects are not needed
        Return New VeltaNoDictionary
    End Function

    ''' <summary>
    ''' Replaces the held results with NewQueryResult, which is spared from Remove during the
    ''' replacement, and then runs a full cache reset.
    ''' </summary>
    Public Sub QueryResultRequeried(ByVal NewQueryResult As VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoQueryResultCarrier.QueryResultRequeried
        If Me.CurrentQueryResult Is Nothing = False Then
            'At any time, this procedure is executed, the previous query result should get deleted.
            'This prevents HashTable conflicts issues in the creation process
            RemoveQueryResults(NewQueryResult)
        End If
        Me.SetQueryResults(NewQueryResult)
        Me.ResetCashedValues(True)
    End Sub

    ''' <remark>Triggered also at the initialization of the LISTBLOCK creation,
    ''' after the SOURCE OBJECT QUERY is requested. The triggered query result looses its instance
    ''' when removed through the creation EXPLORATION.</remark>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        If ValueHolder Is Nothing = False Then
            ' The name is trimmed and upper-cased, so " query " also matches.
            Select Case ValueHolder.Name.Trim.ToUpper
                Case "QUERY"
                    'When ListBlock object is created and the query is set, the signal causes 
                    'the RaiseEvent_ObjectValueChanged to be raised.
                    'So it causes the query to be set twice.
                    SetQuery()
            End Select
        End If
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        ' The reset follows the base handling, so every cache rebuilds from the changed value.
        Me.ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Removes the other results, keeping the passed one from Remove, then adds it and makes this
    ''' block its carrier.
    ''' </summary>
    Public Sub SetQueryResults(ByVal QueryResult As VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoQueryResultCarrier.SetQueryResults
        Me.RemoveQueryResults(QueryResult)
        QueryResults.Add(QueryResult)
        QueryResult.ParentQueryResultsCarrier = Me
    End Sub

    ''' <summary>
    ''' Removes all current results, then adds each new one and makes this block its carrier.
    ''' </summary>
    Public Sub SetQueryResults(ByVal QueryResults As System.Collections.Generic.List(Of VeltaNoQueryResult)) Implements VeltaNoInterfaces.IVeltaNoQueryResultCarrier.SetQueryResults
        Me.RemoveQueryResults()
        For Each SetQueryResult As VeltaNoQueryResult In QueryResults
            Me.QueryResults.Add(SetQueryResult)
            SetQueryResult.ParentQueryResultsCarrier = Me
        Next
    End Sub

    ''' <summary>
    ''' Calls Remove on every held result except NewQueryResult.
    ''' </summary>
    Public Sub RemoveQueryResults(Optional ByVal NewQueryResult As VeltaNoQueryResult = Nothing) Implements VeltaNoInterfaces.IVeltaNoQueryResultCarrier.RemoveQueryResults
        For Each LoopedQueryResult As VeltaNoQueryResult In Me.QueryResults
            If LoopedQueryResult Is NewQueryResult = False Then
                LoopedQueryResult.Remove()
            End If
        Next
        ' The list is cleared in every case, so a spared result is also dropped from the list; it
        ' just does not have Remove called on it.
        Me.QueryResults.Clear()
    End Sub

End Class
