' Shows one value of a row's source object as a cell in a tree view or grid. The value comes from
' a value holder (a property definition or setting), from a query run against the row's object, or
' from a fixed string given to the constructor. Each constructor registers the cell with its row
' and with a column taken from the row's parent query, then measures its text so the row and the
' column can grow to fit it. Position, size, read-only state and back colour are computed on first
' read and kept in paired flag and value fields until ResetPositions clears them. Drawing, mouse
' hit tests and ribbon clipboard commands all work from these cached values. Clipboard commands
' act on the grid cells in the parent UI's selection, and change events from the value holder
' refresh, resize or remove the cell.
Option Explicit On
Option Strict On

Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Windows.Forms

''' <summary>
''' Implementing the tree-view item, menu caller and query-result carrier interfaces lets the view
''' hit-test and draw the cell, lets ribbon items send commands to it, and lets it own the query
''' results its Value getter creates.
''' </summary>
Public Class VeltaNoGridCell
  Implements IVeltaNoTreeViewItem
  Implements IVeltaNoMenuCaller
  Implements IVeltaNoQueryResultCarrier

#Region "Constructors"
  ''' <summary>
  ''' Builds a cell for a fixed value or, when QueryCell is given, a query cell; for query cells
  ''' Value treats the stored _Value as the query text and runs it. When Row is Nothing the
  ''' constructor returns at once, so the cell has no row or column and is not added to any row.
  ''' </summary>
  Public Sub New(ByVal Row As VeltaNoGridRow, ByVal Value As String, ByVal Type As ElviNo.VeltaNoSetting.Types, ByVal ColumnName As String, Optional ByVal ColumnHeader As String = "", Optional ByVal QueryCell As VeltaNoExplorerQueryCell = Nothing, Optional ByVal TerminalBridgeCell As Boolean = False)
    If Row Is Nothing Then
      Exit Sub
    End If

    Me._ParentRow = Row
    ' The column is looked up by name on the row's query, or created there, so cells of the same
    ' name in different rows share one column and its width.
    Me._Column = Me.ParentRow.ParentQuery.GetOrCreateColumn(ColumnName, ColumnHeader, Me, -1, TerminalBridgeCell)
    Me._Type = Type
    Me._Value = Value
    Me._QueryCell = QueryCell

    ' InitialiseCell reads ParentRow and Value, so it must run after the row, value, type and
    ' query cell are stored.
    Call Me.InitialiseCell()
  End Sub

  ''' <summary>
  ''' Builds a cell whose value, type and editing behaviour come from a value holder. Row is
  ''' dereferenced through ParentQuery without a check here, so it must not be Nothing. A blank or
  ''' whitespace-only ColumnName falls back to the holder's Name; for example, a holder named
  ''' "Length" gets the column "Length".
  ''' </summary>
  Public Sub New(ByVal Row As VeltaNoGridRow, ByVal VeltaNoValueHolder As IVeltaNoValueHolder, Optional ByVal ColumnName As String = "", Optional ByVal RawValue As Boolean = False)
    Me._ParentRow = Row

    If ColumnName.Trim() = "" Then
      ColumnName = VeltaNoValueHolder.Name
    End If

    Me._Column = Me.ParentRow.ParentQuery.GetOrCreateColumn(ColumnName, "", Me, -1, False)
    ' Assigning the WithEvents field subscribes _SourceVeltaNoValueHolder_ValueHolderChanged to
    ' this holder. Later reassignments move the subscription, and assigning Nothing drops it.
    Me._SourceVeltaNoValueHolder = VeltaNoValueHolder
    Me._RawValue = RawValue

    Call Me.InitialiseCell()
  End Sub

  ''' <summary>
  ''' Adds the cell to its row, measures the text, then lets the row and column record it. The cell
  ''' has to be in ParentRow.Cells before the row's widest and highest cell checks and before Top
  ''' looks up its index. Assigning CellTextSize marks the size as measured, so the getter's lazy
  ''' path, which also widens the column, is skipped for this first measurement.
  ''' </summary>
  Protected Sub InitialiseCell()
    Call Me.ParentRow.Cells.Add(Me)
    ' The cell can be built before the tree view is inside a form. In that case the shared
    ' measuring helper is used instead of the form's own MeasureText.
    If Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
      Me.CellTextSize = VeltaNoCommonControlTools.MeasureText(Me.Value, Me.CellFont)
    Else
      Me.CellTextSize = Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(Me.Value, Me.CellFont)
    End If
    Call Me.ParentRow.SetWidestTextCell(Me)
    Call Me.ParentRow.SetHighestTextCell(Me)
    Call Me.Column.AddCellIfNeeded(Me)
  End Sub
#End Region

#Region "ValueHolder"
  ''' <summary>
  ''' For query cells that do not allow editing but carry custom ribbon items, the object is the
  ''' row's object when SourceObjectQuery is empty. Otherwise it is the first result of running
  ''' SourceObjectQuery on the row's object, falling back to the row's object when that query
  ''' returns nothing. Non-editable query cells without custom items return Nothing, which
  ''' SubHitTest uses to pass double-clicks to the row. Editable query cells fall through to the
  ''' holder cast below.
  ''' </summary>
  Public ReadOnly Property SourceVeltaNoObject() As VeltaNoObject Implements IVeltaNoTreeViewItem.SourceVeltaNoObject
    Get
      If Me.IsQueryCell Then
        If Not Me.QueryCell.AllowEdit Then
          If Me.QueryCell.CustomRibbonItems.Count > 0 AndAlso Not Me.ParentRow Is Nothing Then
            If Me.QueryCell.SourceObjectQuery = "" Then
              Return Me.ParentRow.SourceVeltaNoObject
            End If

            Dim SourceQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()

            ' ExecuteQuery is given a blank result and returns the result to use, so the returned
            ' value replaces the variable rather than the blank being filled in place.
            SourceQueryResult = Me.ParentRow.SourceVeltaNoObject.ExecuteQuery(Me.QueryCell.SourceObjectQuery, SourceQueryResult)

            Dim ReturnValue As VeltaNoObject = Me.ParentRow.SourceVeltaNoObject

            ' ResultList is read after Remove, so this code depends on Remove leaving the result
            ' list readable.
            SourceQueryResult.Remove()

            If SourceQueryResult.ResultList.Count > 0 Then
              ReturnValue = SourceQueryResult.ResultList(0)
            End If

            Return ReturnValue
          End If

          Return Nothing
        End If
      End If

      ' Every other cell returns its holder as the object. A Nothing holder gives Nothing; a
      ' holder that is not a VeltaNoObject makes DirectCast throw.
      Return DirectCast(Me._SourceVeltaNoValueHolder, VeltaNoObject)
    End Get
  End Property

  ''' <summary>
  ''' Besides the constructor, the Value getter for query cells, Refresh, Draw and the change
  ''' handler reassign this field, and each reassignment moves the event subscription to the new
  ''' holder.
  ''' </summary>
  Private WithEvents _SourceVeltaNoValueHolder As IVeltaNoValueHolder
  Public ReadOnly Property SourceVeltaNoValueHolder() As IVeltaNoValueHolder
    Get
      Return Me._SourceVeltaNoValueHolder
    End Get
  End Property

  Public ReadOnly Property SourcePropertyDefinition() As VeltaNoPropertyDefinition
    Get
      ' Returns Nothing when the holder is a setting or another kind of holder, which the ReadOnly
      ' rules use to pick the right check.
      Return TryCast(Me._SourceVeltaNoValueHolder, VeltaNoPropertyDefinition)
    End Get
  End Property

  Public ReadOnly Property SourceSetting() As VeltaNoSetting
    Get
      ' Returns Nothing unless the holder is a VeltaNoSetting.
      Return TryCast(Me._SourceVeltaNoValueHolder, VeltaNoSetting)
    End Get
  End Property
#End Region

#Region "CellIdentifiers"
  ''' <summary>
  ''' _ForcedReadOnly holds what the setter wrote and overrides everything. _CalculatedReadOnly and
  ''' _ReadOnlyCalculated cache the derived answer until ResetPositions clears the flag.
  ''' </summary>
  Private _CalculatedReadOnly As Boolean
  Private _ForcedReadOnly As Boolean
  Private _ReadOnlyCalculated As Boolean
  Public Property [ReadOnly]() As Boolean
    Get
      ' Setting ReadOnly to False only removes the forcing; the calculated rules below still
      ' apply.
      If Me._ForcedReadOnly Then
        Return True
      End If

      If Me._ReadOnlyCalculated Then
        Return Me._CalculatedReadOnly
      End If

      ' Select Case True takes the first case that holds, so the order decides the answer. A query
      ' cell is judged by AllowEdit alone, even if its row's object is read-only. For a non-raw
      ' holder whose stored value contains a query and whose ProcessQueries is on, the shown text
      ' is computed, so the cell is read-only. The same cell in raw mode does not match the Not
      ' RawValue case, reaches Case Else and is editable.
      Select Case True
        Case Me.IsQueryCell
          Me._CalculatedReadOnly = Not Me.QueryCell.AllowEdit
        Case Me.SourceVeltaNoObject Is Nothing
          Me._CalculatedReadOnly = True
        Case (Not Me.SourcePropertyDefinition Is Nothing) AndAlso (Me.SourcePropertyDefinition.IsReadOnlyProperty(Me.ParentRow.SourceVeltaNoWorkObject))
          Me._CalculatedReadOnly = True
        Case (Not Me.SourceSetting Is Nothing) AndAlso (Me.SourceSetting.ReadOnly)
          Me._CalculatedReadOnly = True
        Case Me.ParentRow.SourceVeltaNoObject.ReadOnly
          Me._CalculatedReadOnly = True
        Case (Me.SourceVeltaNoValueHolder.IsCatalogueIDProperty(Me.ParentRow.SourceVeltaNoWorkObject)) AndAlso (Me.ParentRow.SourceVeltaNoWorkObject.CatalogueIDFrozen)
          ' This case returns directly, so the cache flag is not set and the catalogue check runs
          ' again on the next read.
          Return True
        Case Not Me.RawValue
          If VeltaNoSetting.ValueContainsQuery(Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, False)) AndAlso Me.SourceVeltaNoValueHolder.ProcessQueries Then
            Me._CalculatedReadOnly = True
          Else
            Me._CalculatedReadOnly = False
          End If
        Case Else
          Me._CalculatedReadOnly = False
      End Select

      ' Marking the result as calculated makes later reads return the cached value until
      ' ResetPositions runs.
      Me._ReadOnlyCalculated = True

      Return Me._CalculatedReadOnly
    End Get
    Set(ByVal value As Boolean)
      ' The setter only writes the forcing flag and leaves the calculated cache alone.
      Me._ForcedReadOnly = value
    End Set
  End Property

  Private _ParentRow As VeltaNoGridRow
  Public ReadOnly Property ParentRow() As VeltaNoGridRow
    Get
      Return Me._ParentRow
    End Get
  End Property

  Private _Column As VeltaNoGridColumn
  Public ReadOnly Property Column() As VeltaNoGridColumn
    Get
      Return Me._Column
    End Get
  End Property
#End Region

#Region "CellPosition"
  Private _LeftCalculated As Boolean = False
  Private _CalculatedLeft As Integer
  ''' <summary>
  ''' In collapsed rows the cell lines up under its column. In expanded rows, where fields are
  ''' listed one under another, the value sits right of its label box. For example, a row Left of
  ''' 10, an indent of 20 and a widest label of 100 give Left = 130. CellHeaderArea's expanded case
  ''' reads Top and Height but not Left, so this does not recurse.
  ''' </summary>
  Public ReadOnly Property Left() As Integer Implements IVeltaNoTreeViewItem.Left
    Get
      If Me._LeftCalculated Then
        Return Me._CalculatedLeft
      End If

      Select Case Me.ParentRow.FieldsExpanded
        Case False
          Me._CalculatedLeft = Me.Column.Left
        Case True
          Me._CalculatedLeft = Me.CellHeaderArea.Right
      End Select

      Me._LeftCalculated = True

      Return Me._CalculatedLeft
    End Get
  End Property

  ''' <summary>
  ''' Right and Bottom are not cached themselves; they are rebuilt from the cached Left/Width and
  ''' Top/Height.
  ''' </summary>
  Public ReadOnly Property Right() As Integer Implements IVeltaNoTreeViewItem.Right
    Get
      Return Me.Left + Me.Width
    End Get
  End Property

  Private _TopCalculated As Boolean = False
  Private _CalculatedTop As Integer
  ''' <summary>
  ''' Expanded cells are stacked: the first cell starts 2 px below the row's bottom, and each later
  ''' cell starts at the previous cell's Bottom. For example, a row bottom of 40 and a first cell
  ''' height of 20 put the first cell at 42 and the second at 62. Reading a late cell's Top walks
  ''' back through the earlier cells, each of which caches its own value.
  ''' </summary>
  Public ReadOnly Property Top() As Integer Implements IVeltaNoTreeViewItem.Top
    Get
      If Me._TopCalculated Then
        Return Me._CalculatedTop
      End If

      Select Case Me.ParentRow.FieldsExpanded
        Case False
          Me._CalculatedTop = Me.ParentRow.Top
        Case True
          ' The position comes from the cell's index in ParentRow.Cells, so cells are stacked in
          ' the order they were added by InitialiseCell.
          If Me.ParentRow.Cells.IndexOf(Me) = 0 Then
            Me._CalculatedTop = Me.ParentRow.Bottom + 2
          Else
            Me._CalculatedTop = Me.ParentRow.Cells(Me.ParentRow.Cells.IndexOf(Me) - 1).Bottom
          End If
      End Select

      Me._TopCalculated = True
      Return Me._CalculatedTop
    End Get
  End Property

  Public ReadOnly Property Bottom() As Integer Implements IVeltaNoTreeViewItem.Bottom
    Get
      Return Me.Top + Me.Height
    End Get
  End Property
#End Region

#Region "CellValue"
  Private _Value As String
  ''' <summary>
  ''' Builds the text shown in the cell and used for measuring, copying and check-box state. Query
  ''' cells, link holders, holder-less cells and ordinary holders each get their own branch. A
  ''' terminal-junction port suffix may then be appended.
  ''' </summary>
  Public ReadOnly Property Value() As String
    Get
      Dim ReturnValue As String = ""

      Select Case True
        Case Me.IsQueryCell
          ' A query cell reruns its query when it has no result yet, or when the current result
          ' text differs from the text last drawn. Running the query replaces the holder with the
          ' last property definition the query touched, which moves the change-event subscription.
          ' It also stores the last work object for Navigate, and SetQueryResults drops the
          ' earlier results.
          If Me.QueryResult Is Nothing OrElse Me.QueryResult.ResultString(True) <> Me.LastDrawnValue Then

            Dim NewQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()

            NewQueryResult = Me.ParentRow.SourceVeltaNoObject.ExecuteQuery(Me._Value, NewQueryResult)

            Me._SourceVeltaNoValueHolder = NewQueryResult.LastQueriedPropertyDefinition
            Me.LastQueriedWorkObject = NewQueryResult.LastQueriedWorkObject

            Me.SetQueryResults(NewQueryResult)
          End If

          ReturnValue = Me.QueryResult.ResultString(True)
          ' The missing-query marker is removed, so a query that does not exist shows as blank
          ' instead of an error.
          ReturnValue = ReturnValue.Replace("#ERROR: No Such Query", "")
        ' Non-raw link cells show a fixed prompt when a link is stored and nothing when it is
        ' blank. Raw mode, including the Shift-hover view through ShowRawWebLink, skips this case
        ' and shows the stored link text through DisplayedValue.
        Case (Not Me.SourceVeltaNoValueHolder Is Nothing) AndAlso (Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Link) AndAlso Not Me.RawValue
          If Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, True).Trim() <> "" Then
            ReturnValue = "Click to follow link."
          Else
            ReturnValue = ""
          End If
        Case Me.SourceVeltaNoValueHolder Is Nothing
          ReturnValue = Me._Value
        Case Else
          ' The second argument asks for processed display text unless the cell is raw, so raw
          ' cells show the stored form.
          ReturnValue = Me.SourceVeltaNoValueHolder.DisplayedValue(Me.ParentRow.SourceVeltaNoObject, Not Me.RawValue)
      End Select

      ' Ports not yet linked get a suffix: "[Available]" under a modal UI and "[Unrepresented]"
      ' otherwise. No suffix is added while no parent UI can be found.
      If Me.ShowAsUnrepresentedTerminalJunctionConnectionPort Then
        Dim ParentVeltaNoUI As IVeltaNoUI = VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me.ParentTreeView)

        Select Case True
          Case ParentVeltaNoUI Is Nothing
            'The form may not be initialised yet.
          Case ParentVeltaNoUI.Modal
            ReturnValue &= " [Available]"
          Case Else
            ReturnValue &= " [Unrepresented]"
        End Select
      End If

      Return ReturnValue
    End Get
  End Property
#End Region

#Region "CellType"
  Private _Type As VeltaNoSetting.Types = VeltaNoSetting.Types.Text
  ''' <summary>
  ''' The holder's type takes priority. The constructor's Type, defaulting to Text, is used only by
  ''' cells without a holder.
  ''' </summary>
  Public ReadOnly Property Type() As VeltaNoSetting.Types
    Get
      Select Case Nothing Is Me.SourceVeltaNoValueHolder
        Case True
          Return Me._Type
        Case Else
          Return Me.SourceVeltaNoValueHolder.ValueType
      End Select
    End Get
  End Property
#End Region

#Region "CellSize"
  Private _WidthCalculated As Boolean = False
  Private _CalculatedWidth As Integer
  ''' <summary>
  ''' Grid rows take their column's width so a column lines up across rows. Other display types take
  ''' the row's widest text cell, so expanded fields share one width. The result is raised to the
  ''' column's minimum; for example, a column width of 40 with a minimum of 60 gives 60.
  ''' </summary>
  Public Overloads Property Width() As Integer Implements IVeltaNoTreeViewItem.Width
    Get
      If Me._WidthCalculated Then
        Return Me._CalculatedWidth
      End If

      Dim CalculatedWidth As Integer

      If Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
        CalculatedWidth = Me.Column.Width
      Else
        CalculatedWidth = Me.ParentRow.WidestTextCell
      End If

      If CalculatedWidth < Me.Column.MinimumColumnWidth Then
        CalculatedWidth = Me.Column.MinimumColumnWidth
      End If

      Me._CalculatedWidth = CalculatedWidth
      Me._WidthCalculated = True

      Return CalculatedWidth
    End Get
    Set(ByVal value As Integer)
      ' The setter resets the tree view's positions and then writes the width onto the column, not
      ' the cell. In grid rows this widens every cell read from that column.
      Call Me.ParentTreeView.ResetPositions()
      Me.Column.Width = value
    End Set
  End Property

  Private _CellHeight As Integer
  ''' <summary>
  ''' CellHeight only matters while the row's fields are expanded. Collapsed cells take the row's
  ''' height instead.
  ''' </summary>
  Public Property CellHeight() As Integer
    Get
      Return Me._CellHeight
    End Get
    Set(value As Integer)
      Me._CellHeight = value
    End Set
  End Property

  Private _HeightCalculated As Boolean = False
  Private _CalculatedHeight As Integer
  ''' <summary>
  ''' Collapsed cells share the row's height. In expanded rows, query cells get 0 so they take no
  ''' vertical space in the stack. Other cells take the larger of their own CellHeight and the
  ''' column's header height; for example, 18 against a header of 22 gives 22.
  ''' </summary>
  Public Overloads Property Height() As Integer Implements IVeltaNoTreeViewItem.Height
    Get
      If Me._HeightCalculated Then
        Return Me._CalculatedHeight
      End If

      Dim CalculatedHeight As Integer

      Select Case Me.ParentRow.FieldsExpanded
        Case False
          CalculatedHeight = Me.ParentRow.Height
        Case True
          If Me.IsQueryCell Then
            CalculatedHeight = 0
          Else
            If Me._CellHeight > Me.Column.HeaderHeight Then
              CalculatedHeight = Me._CellHeight
            Else
              CalculatedHeight = Me.Column.HeaderHeight
            End If
          End If
      End Select

      Me._CalculatedHeight = CalculatedHeight
      Me._HeightCalculated = True
      Return CalculatedHeight
    End Get
    Set(value As Integer)

      ' Positions are reset first so the cached tops below this cell are recomputed with the new
      ' height.
      Call Me.ParentTreeView.ResetPositions()

      Select Case Me.ParentRow.FieldsExpanded
        Case False
          ' A collapsed grid row can only grow through this setter, and only when the value is
          ' above the current row height. Collapsed tree-node rows ignore the value.
          If Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
            If value > Me.ParentRow.Height Then
              Me.ParentRow.Height = value
            End If
          End If
        Case True
          Me._CellHeight = value
      End Select
    End Set
  End Property

#End Region

#Region "CellDisplay"
  Private _CellFont As System.Drawing.Font
  ''' <summary>
  ''' Non-raw link cells use an underlined copy of the tree view's font. It is built once and kept
  ''' in _CellFont. Raw link cells and every non-link cell use the tree view's font directly. A font
  ''' given through the setter only takes effect for non-raw link cells.
  ''' </summary>
  Public Property CellFont() As System.Drawing.Font
    Get
      Select Case True
        Case (Not Me.SourceVeltaNoValueHolder Is Nothing) AndAlso (Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Link)
          If Me._CellFont Is Nothing Then
            If Not Me.SourceVeltaNoValueHolder Is Nothing Then
              If (Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Link) And (Me.RawValue = False) Then
                Me._CellFont = New Drawing.Font(Me.ParentRow.ParentQuery.ParentTreeView.Font.FontFamily, Me.ParentRow.ParentQuery.ParentTreeView.Font.Size, Drawing.FontStyle.Underline)
                Return Me._CellFont
              End If
            End If
          End If

          If Me.RawValue = False Then
            Return Me._CellFont
          Else
            Return Me.ParentRow.ParentQuery.ParentTreeView.Font
          End If
        Case Else
          Return Me.ParentRow.ParentQuery.ParentTreeView.Font
      End Select
    End Get
    Set(ByVal value As System.Drawing.Font)
      Me._CellFont = value
    End Set
  End Property

  ''' <summary>
  ''' Standard text is opaque black and links are blue. ForeColor picks between the two.
  ''' </summary>
  Private _StandardForeColor As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 0, 0, 0)
  Private _LinkForeColor As System.Drawing.Color = System.Drawing.Color.Blue

  ''' <summary>
  ''' A link turns standard colour when the cell is raw or when it is hovered with Shift held. That
  ''' Shift-hover state is the same one that makes ShowRawWebLink show the stored link text.
  ''' </summary>
  Public ReadOnly Property ForeColor() As System.Drawing.Color
    Get
      Select Case Nothing Is Me.SourceVeltaNoValueHolder

        Case True
          Return Me._StandardForeColor
        Case Else
          Select Case Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Link
            Case True
              Select Case (Me.RawValue = True) Or ((Me.ParentTreeView.MouseOverItem Is Me) AndAlso (My.Computer.Keyboard.ShiftKeyDown))

                Case True
                  Return Me._StandardForeColor
                Case Else
                  Return Me._LinkForeColor
              End Select
            Case Else
              Return Me._StandardForeColor
          End Select
      End Select

    End Get
  End Property

  ''' <summary>
  ''' Returns no items when the holder, row or row object is missing. Otherwise the holder's raw
  ''' list is passed through query processing against the row's object, and the result is split on
  ''' CRLF with empty entries dropped; for example "A" CRLF CRLF "B" gives A and B.
  ''' </summary>
  Public ReadOnly Property ListOfValues() As List(Of String)
    Get
      Dim ReturnValues As New List(Of String)

      Select Case True
        Case Me.SourceVeltaNoValueHolder Is Nothing
          Return ReturnValues
        Case Me.ParentRow Is Nothing
          Return ReturnValues
        Case Me.ParentRow.SourceVeltaNoObject Is Nothing
          Return ReturnValues
        Case Else
          Dim ScriptValue As String = ""

          Call VeltaNoSetting.SharedProcessQueriesForValue(Me.ParentRow.SourceVeltaNoObject, Me.SourceVeltaNoValueHolder.RawList(False), ScriptValue, True)

          For Each OneValue In ScriptValue.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            ReturnValues.Add(OneValue)
          Next

          Return ReturnValues
      End Select
    End Get
  End Property

  ''' <summary>
  ''' This dictionary is shared by every cell. It is keyed by the holder's RawList(True) text, so
  ''' holders with identical list text reuse one measured width.
  ''' </summary>
  Private Shared _CashedWidestListItemPerValueHolder As New Dictionary(Of String, Integer)
  Private Shared ReadOnly Property WidestListItemPerValueHolder() As Dictionary(Of String, Integer)
    Get
      Return VeltaNoGridCell._CashedWidestListItemPerValueHolder
    End Get
  End Property

  ''' <summary>
  ''' Chooses the background for drawing and stores it in _CashedBackColor. Drawing for selection
  ''' while the row is not selected uses the tree view's selection colour. While the row is
  ''' selected, the colour from the previous read is kept. Unconnected terminal ports get a fixed
  ''' highlight colour. Expanded fields use the tree background when read-only and white when
  ''' editable, and collapsed cells use the row's read-only or normal colour. The hover colour is
  ''' returned without replacing the stored choice.
  ''' </summary>
  Public ReadOnly Property BackColor(Optional ByVal ForSelection As Boolean = False) As System.Drawing.Color
    Get

      Select Case True
        Case ForSelection
          If Me.ParentRow.Selected = False Then
            Me._CashedBackColor = Me.ParentTreeView.CellSelectionColor
          End If
        Case Me.ShowAsUnrepresentedTerminalJunctionConnectionPort
          Me._CashedBackColor = Color.FromArgb(255, 163, 255, 142)
        Case Me.ParentRow.FieldsExpanded
          If Me.ReadOnly Then
            Me._CashedBackColor = Me.ParentTreeView.BackColor
          Else
            Me._CashedBackColor = Color.White
          End If
        Case Else
          If Me.ReadOnly Then
            Me._CashedBackColor = Me.ParentRow.ReadOnlyBackColor
          Else
            Me._CashedBackColor = Me.ParentRow.BackColor
          End If
      End Select

      Me._BackColorCashed = True

      If Me.ParentTreeView.MouseOverItem Is Me Then
        Return Me.MouseOverBackColor
      Else
        Return Me._CashedBackColor
      End If
    End Get
  End Property

  Private _CashedBackColor As Drawing.Color
  Private _BackColorCashed As Boolean = False
  ''' <summary>
  ''' Returns Nothing once the row or its query is gone, for example after Remove clears _ParentRow.
  ''' Many members dereference the result without a check.
  ''' </summary>
  Public ReadOnly Property ParentTreeView() As VeltaNoTreeView
    Get
      If (Not Me.ParentRow Is Nothing) AndAlso (Not Me.ParentRow.ParentQuery Is Nothing) Then
        Return Me.ParentRow.ParentQuery.ParentTreeView
      Else
        Return Nothing
      End If
    End Get
  End Property

  Private _TextAlign As ContentAlignment
  Public Property TextAlign() As System.Drawing.ContentAlignment
    Get
      ' ContentAlignment defines no member with value 0, so the field's default means "not set",
      ' and the column's cell alignment is used until a value is assigned.
      If Me._TextAlign = 0 Then
        Return Me.Column.CellTextAlign
      Else
        Return Me._TextAlign
      End If
    End Get
    Set(ByVal value As System.Drawing.ContentAlignment)
      Me._TextAlign = value
    End Set
  End Property
#End Region

#Region "Selection"
  ''' <summary>
  ''' Selection state lives in the parent UI's selected item list, not in this cell. The getter
  ''' reports False while there is no view.
  ''' </summary>
  Public Overloads Property Selected() As Boolean Implements IVeltaNoTreeViewItem.Selected
    Get
      If Me.GetView Is Nothing Then
        Return False
      End If

      If Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Me) Then
        Return True
      Else
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      ' Setting the value the cell already has does nothing, which keeps the graphical display
      ' from being retargeted again.
      If value = Me.Selected Then Exit Property

      If value Then
        Me.GetView.ParentVeltaNoUI.AddToSelectedItems(Me, False, False, False)

        Dim ParentVeltaNoView As VeltaNoView = TryCast(Me.GetView, VeltaNoView)

        ' In a VeltaNoView, selecting a holder-less cell points the graphical display at the row's
        ' object. Selecting the "Length" property of a rail or wire duct row points it at the
        ' parent layout block of that object's first layout block instance, when one exists. Other
        ' holder cells leave the display as it is.
        If Not ParentVeltaNoView Is Nothing Then
          If Not Me.SourceVeltaNoObject Is Nothing Then
            If Not Me.SourceVeltaNoValueHolder Is Nothing Then
              'If length is selected.
              Dim LengthPropertyDefinition As VeltaNoPropertyDefinition = TryCast(Me.SourceVeltaNoValueHolder, VeltaNoPropertyDefinition)

              Dim CableToDrawLinesThrough As VeltaNoRail = TryCast(Me.ParentRow.SourceVeltaNoObject, VeltaNoRail)
              Dim DuctToDrawLinesThrough As VeltaNoWireDuct = TryCast(Me.ParentRow.SourceVeltaNoObject, VeltaNoWireDuct)

              If (Not LengthPropertyDefinition Is Nothing) AndAlso (LengthPropertyDefinition.Name = "Length") Then
                Select Case True
                  Case Not CableToDrawLinesThrough Is Nothing
                    If (Not CableToDrawLinesThrough.FirstLayoutBlock Is Nothing) AndAlso (Not CableToDrawLinesThrough.FirstLayoutBlock.LayoutInstance Is Nothing) Then
                      ParentVeltaNoView.GraphicalDisplay.SourceVeltaNoObject = CType(CableToDrawLinesThrough.FirstLayoutBlock.LayoutInstance, VeltaNoGraphicalObject).ParentLayoutBlock
                    End If
                  Case Not DuctToDrawLinesThrough Is Nothing
                    If (Not DuctToDrawLinesThrough.FirstLayoutBlock Is Nothing) AndAlso (Not DuctToDrawLinesThrough.FirstLayoutBlock.LayoutInstance Is Nothing) Then
                      ParentVeltaNoView.GraphicalDisplay.SourceVeltaNoObject = CType(DuctToDrawLinesThrough.FirstLayoutBlock.LayoutInstance, VeltaNoGraphicalObject).ParentLayoutBlock
                    End If
                End Select
              End If
            Else
              ParentVeltaNoView.GraphicalDisplay.SourceVeltaNoObject = Me.ParentRow.SourceVeltaNoObject
            End If
          End If
        End If
      Else
        ' Clearing the selection does not remove this cell from the list here. It calls
        ' EnsureAnObjectIsSelected on the parent UI.
        Me.GetView.ParentVeltaNoUI.EnsureAnObjectIsSelected()
      End If
    End Set
  End Property

  ''' <summary>
  ''' True when some other selected item shares this cell's source object, such as the cell's own
  ''' row when that row is selected.
  ''' </summary>
  Public ReadOnly Property SelectedIndirect() As Boolean Implements IVeltaNoTreeViewItem.SelectedIndirect
    Get
      If Me.GetView Is Nothing Then
        Return False
      End If

      For Each OneSelectedVeltaNoUIItem In Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList()
        If (Not OneSelectedVeltaNoUIItem Is Me) And (OneSelectedVeltaNoUIItem.SourceVeltaNoObject Is Me.SourceVeltaNoObject) Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Private _SelectedBackColor As System.Drawing.Color = System.Drawing.Color.DarkGray
  Public Property SelectedBackColor() As System.Drawing.Color Implements IVeltaNoTreeViewItem.SelectedBackColor
    Get
      Return Me._SelectedBackColor
    End Get
    Set(ByVal value As System.Drawing.Color)
      Me._SelectedBackColor = value
    End Set
  End Property

  Private _MouseOver As Boolean
  Public Property MouseOver() As Boolean Implements IVeltaNoTreeViewItem.MouseOver
    Get
      Return Me._MouseOver
    End Get
    Set(ByVal value As Boolean)
      Me._MouseOver = value
    End Set
  End Property

  Private _IndirectMouseOver As Boolean
  Public Property IndirectMouseOver() As Boolean Implements IVeltaNoTreeViewItem.IndirectMouseOver
    Get
      Return Me._IndirectMouseOver
    End Get
    Set(ByVal value As Boolean)
      ' The view is invalidated only when the value changes, so repeated hover updates with the
      ' same state cause no repaint.
      If value <> Me._IndirectMouseOver Then
        Me._IndirectMouseOver = value
        Me.GetView().Invalidate()
      End If
    End Set
  End Property

  Private _MouseOverBackColor As System.Drawing.Color = Color.FromArgb(255, 195, 195, 195)
  Public Property MouseOverBackColor() As System.Drawing.Color Implements IVeltaNoTreeViewItem.MouseOverBackColor
    Get
      Return Me._MouseOverBackColor
    End Get
    Set(ByVal value As System.Drawing.Color)
      Me._MouseOverBackColor = value
    End Set
  End Property

  Public ReadOnly Property ItemRegion() As System.Drawing.Region Implements IVeltaNoTreeViewItem.ItemRegion
    Get
      ' The clickable and repaint region is built by the shared display tools from this cell.
      Return VeltaNoControlDisplayTools.GetGridItemRegion(Me)
    End Get
  End Property

  Public ReadOnly Property SelectableArea() As System.Drawing.Rectangle Implements IVeltaNoTreeViewItem.SelectableArea
    Get
      ' Hit testing and highlighting use the full cell rectangle, not the 1-pixel inset form used
      ' when filling for selection.
      Return Me.CellArea(False)
    End Get
  End Property

  Public ReadOnly Property HighlightedArea() As System.Drawing.Rectangle Implements IVeltaNoTreeViewItem.HighlightedArea
    Get
      Return Me.CellArea(False)
    End Get
  End Property

  Private _CellArea As New Drawing.Rectangle
  ''' <summary>
  ''' Builds the cell rectangle in unscrolled coordinates; callers subtract VerticalOffSet before
  ''' painting. Rectangle is a structure, so each caller gets a copy of the shared field.
  ''' ForSelection moves the top-left in by 1 px and shrinks the size by 1 px, so (100, 40, 80, 20)
  ''' becomes (101, 41, 79, 19), which leaves the top and left border lines visible.
  ''' </summary>
  Public ReadOnly Property CellArea(Optional ByVal ForSelection As Boolean = False) As System.Drawing.Rectangle
    Get
      With Me._CellArea
        .X = Me.Left
        .Y = Me.Top
        .Width = Me.Width
        .Height = Me.Height

        If ForSelection Then
          .X += 1
          .Y += 1
          .Width -= 1
          .Height -= 1
        End If
      End With

      Return Me._CellArea
    End Get
  End Property

  Private _CellHeaderArea As New Drawing.Rectangle
  ''' <summary>
  ''' In collapsed rows the label is a 14-px strip starting 15 px above the cell, as wide as the
  ''' column and offset by the row header's right edge. In expanded rows it is a box left of the
  ''' value: it starts at the row's Left plus the tree's indent, is as wide as the query's widest
  ''' label, and has the cell's own Top and Height. Only the expanded form feeds Left.
  ''' </summary>
  Public ReadOnly Property CellHeaderArea() As System.Drawing.Rectangle
    Get
      With Me._CellHeaderArea
        Select Case Me.ParentRow.FieldsExpanded
          Case False
            .X = Me.Column.Left + Me.ParentRow.RowHeader.Right
            .Y = Me.Top - 15
            .Width = Me.Column.Width
            .Height = 14
            Return Me._CellHeaderArea
          Case True
            .X = Me.ParentRow.Left + Me.ParentTreeView.RowIndentValue
            .Y = Me.Top
            .Width = Me.ParentRow.ParentQuery.WidestTextColumn
            .Height = Me.Height
            Return Me._CellHeaderArea
        End Select
      End With
    End Get
  End Property

  Private _CellTextSize As Size
  Private _CellTextSizeCalculated As Boolean = False
  ''' <summary>
  ''' The first read measures Value with CellFont through the form and widens the column when the
  ''' text is wider. For example, text of 120 px in an 80-px column sets the column to 120. This
  ''' path needs a form, unlike InitialiseCell. The setter stores a size and marks it measured, so
  ''' the widening step is skipped after a setter call.
  ''' </summary>
  Public Property CellTextSize() As Size
    Get
      If Me._CellTextSizeCalculated = False Then
        Me._CellTextSize = Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(Me.Value, Me.CellFont)
        Me._CellTextSizeCalculated = True

        If Me.Column.Width < Me._CellTextSize.Width Then
          Me.Column.Width = Me._CellTextSize.Width
        End If
      End If

      Return Me._CellTextSize
    End Get
    Set(ByVal value As Size)
      Me._CellTextSize = value
      Me._CellTextSizeCalculated = True
    End Set
  End Property

  Private _CheckBoxIcon As Image
  Private Property CheckBoxIcon() As System.Drawing.Image
    Get
      Return Me._CheckBoxIcon
    End Get
    Set(ByVal value As System.Drawing.Image)
      Me._CheckBoxIcon = value
    End Set
  End Property

  Private ReadOnly Property DropDownArea() As System.Drawing.Rectangle
    Get
      ' The drop-down strip is DropDownIconWidth wide at the cell's right edge and spans the full
      ' height; a Right of 200 and an icon width of 16 put it at X 184.
      Return New Drawing.Rectangle(Me.Right - Me.ParentTreeView.DropDownIconWidth, Me.Top, Me.ParentTreeView.DropDownIconWidth, Me.Height)
    End Get
  End Property

  Private _CheckBoxArea As New Drawing.Rectangle
  ''' <summary>
  ''' The area stays empty until DrawCheckBox sets an icon. Then it is a square of three quarters of
  ''' the minimum row height, centred vertically. For example, a minimum row height of 20 gives 15,
  ''' and a cell height of 25 gives a margin of 5. Expanded rows inset it from the left by that
  ''' margin. Collapsed rows centre it horizontally; a width of 60 gives Left plus CInt(22.5), which
  ''' is 22 under banker's rounding.
  ''' </summary>
  Private ReadOnly Property CheckBoxArea() As System.Drawing.Rectangle
    Get
      If Me.CheckBoxIcon Is Nothing Then
        Return Me._CheckBoxArea
      Else
        Me._CheckBoxArea.Height = CInt(Me.ParentTreeView.MinimumRowHeight * 0.75)
        Me._CheckBoxArea.Width = Me._CheckBoxArea.Height

        Dim MarginFromCell As Integer = CInt((Me.Height - Me._CheckBoxArea.Height) / 2)
        Me._CheckBoxArea.Y = Me.Top + MarginFromCell

        If Me.ParentRow.FieldsExpanded Then
          Me._CheckBoxArea.X = Me.Left + MarginFromCell
        Else
          Me._CheckBoxArea.X = Me.Left + CInt((Me.Width - Me._CheckBoxArea.Width) / 2)
        End If

        Return Me._CheckBoxArea
      End If
    End Get
  End Property

  ''' <summary>
  ''' The colour swatch is inset 4 px from the top-left. Its width is reduced by 10 and its height
  ''' by 9, and list holders also leave room for the drop-down strip. An 80 by 20 cell without a
  ''' list gives a 70 by 11 swatch.
  ''' </summary>
  Private ReadOnly Property ColorDisplayArea() As System.Drawing.Rectangle
    Get
      Dim TopLeft As New Point(Me.Left + 4, Me.Top + 4)
      Dim Size As Size

      If Me.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.None Then
        Size = New Size(Me.Width - 10, Me.Height - 9)
      Else
        Size = New Size(Me.Width - 10 - Me.ParentTreeView.DropDownIconWidth, Me.Height - 9)
      End If

      Return New Drawing.Rectangle(TopLeft, Size)
    End Get
  End Property

  ''' <summary>
  ''' VB runs only the first matching case and then leaves the Select. A grid-row cell is therefore
  ''' hidden only by its column's Hidden flag, and in tree-node rows only expanded cells that are
  ''' not query cells are shown. A row that is not displayed hides all of its cells.
  ''' </summary>
  Public ReadOnly Property Displayed() As Boolean
    Get
      Select Case True
        Case Not Me.ParentRow.Displayed
          Return False
        Case Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
          If Me.Column.Hidden Then
            Return False
          End If
        Case Not Me.ParentRow.FieldsExpanded
          Return False
        Case Me.IsQueryCell
          Return False
      End Select

      Return True
    End Get
  End Property

  Private ReadOnly Property DraggedOverArea() As System.Drawing.Rectangle
    Get
      Dim ReturnValue As System.Drawing.Rectangle

      ' The drag-over outline is inset 2 px on each side of the cell.
      ReturnValue.X = Me.Left + 2
      ReturnValue.Y = Me.Top + 2
      ReturnValue.Width = Me.Width - 4
      ReturnValue.Height = Me.Height - 4

      Return ReturnValue
    End Get
  End Property
#End Region

#Region "RawValue"
  Private _RawValue As Boolean = False
  ''' <summary>
  ''' The tree-wide raw toggle wins first, then a link cell showing its raw link, then the cell's
  ''' own flag from the constructor. The setter changes only that last flag.
  ''' </summary>
  Public Property RawValue() As Boolean
    Get
      Select Case True
        Case (Not Me.ParentTreeView Is Nothing) AndAlso (Me.ParentTreeView.ShowCellRawValues)
          Return True
        Case (Me.Type = VeltaNoSetting.Types.Link) AndAlso (Me.ShowRawWebLink)
          Return True
        Case Else
          Return Me._RawValue
      End Select
    End Get
    Set(ByVal value As Boolean)
      Me._RawValue = value
    End Set
  End Property

  Private _ShowRawWebLink As Boolean = False
  Public Property ShowRawWebLink() As Boolean
    Get
      Select Case True
        ' Hovering with Shift held shows the raw link without writing the field. SubHitTest writes
        ' the field to keep the link raw while it is edited.
        Case (Me.ParentTreeView.MouseOverItem Is Me) AndAlso (My.Computer.Keyboard.ShiftKeyDown)
          Return True
        Case Else
          Return Me._ShowRawWebLink
      End Select

    End Get
    Set(ByVal value As Boolean)
      Me._ShowRawWebLink = value
    End Set
  End Property
#End Region

#Region "GraphicalControls"
  Public ReadOnly Property GetView() As IVeltaNoView Implements IVeltaNoTreeViewItem.GetView
    Get
      ' Goes through ParentTreeView, so it needs the cell to still have a row and a query.
      Return Me.ParentTreeView.GetView()
    End Get
  End Property

  Public ReadOnly Property GraphicsOwnerControl As Control Implements IVeltaNoTreeViewItem.GraphicsOwnerControl
    Get
      Return Me.ParentTreeView
    End Get
  End Property
#End Region

#Region "QueryCells"
  Private _QueryCell As VeltaNoExplorerQueryCell
  Public ReadOnly Property QueryCell() As VeltaNoExplorerQueryCell
    Get
      Return Me._QueryCell
    End Get
  End Property

  Public ReadOnly Property IsQueryCell() As Boolean
    Get
      ' A cell is a query cell only when the constructor was given a VeltaNoExplorerQueryCell.
      If Not Me.QueryCell Is Nothing Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
#End Region

#Region "ValueChangedStuff"
  Private _PreviousDisplayedValue As String = ""
  ''' <summary>
  ''' The change handler compares new display text with this value and skips resizing and repainting
  ''' when they are equal. It starts empty, so the first non-empty text counts as a change.
  ''' </summary>
  Private Property PreviousDisplayedValue() As String
    Get
      Return Me._PreviousDisplayedValue
    End Get
    Set(ByVal value As String)
      Me._PreviousDisplayedValue = value
    End Set
  End Property

  Private _OldCellValue As String
#End Region

#Region "BridgeCells"
  ''' <summary>
  ''' Decided by the column's type; bridge cells draw bridge lines instead of text.
  ''' </summary>
  Public ReadOnly Property IsBridgeCell() As Boolean
    Get
      If Not TryCast(Me.Column, VeltaNoTerminalBridgeColumn) Is Nothing Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property TerminalBridgeColumn() As VeltaNoTerminalBridgeColumn
    Get
      Return TryCast(Me.Column, VeltaNoTerminalBridgeColumn)
    End Get
  End Property

  Private _BridgeLines As New List(Of VeltaNoTerminalBridgeLine)
  Public ReadOnly Property BridgeLines() As List(Of VeltaNoTerminalBridgeLine)
    Get
      Return Me._BridgeLines
    End Get
  End Property

  ''' <summary>
  ''' Rows whose object is neither a terminal junction nor a terminal count as drawn because there
  ''' is nothing to bridge. Terminal rows count as drawn once some bridge line shows a dot, so a
  ''' terminal with no lines returns False.
  ''' </summary>
  Public ReadOnly Property BridgeDrawn() As Boolean
    Get
      Dim ParentTerminalJunction As VeltaNoTerminalJunction = TryCast(Me.ParentRow.SourceVeltaNoObject, VeltaNoTerminalJunction)
      Dim ParentTerminal As VeltaNoTerminal = TryCast(Me.ParentRow.SourceVeltaNoObject, VeltaNoTerminal)

      If ParentTerminalJunction Is Nothing And ParentTerminal Is Nothing Then
        Return True
      End If

      For Each OneTerminalBridgeLine In Me.BridgeLines
        If OneTerminalBridgeLine.ShowDot Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property
#End Region

#Region "ExplorerItems"
  Private _QueryResult As VeltaNoQueryResult
  Private _QueryResults As New List(Of VeltaNoQueryResult)

  Private _LastQueriedWorkObject As VeltaNoWorkObject = Nothing
  ''' <summary>
  ''' Set when the Value getter runs the cell's query; Navigate goes to this object first when it is
  ''' set.
  ''' </summary>
  Public Property LastQueriedWorkObject() As VeltaNoWorkObject
    Get
      Return Me._LastQueriedWorkObject
    End Get
    Set(ByVal value As VeltaNoWorkObject)
      Me._LastQueriedWorkObject = value
    End Set
  End Property

  Public ReadOnly Property InducedParenthoodLevel() As Integer Implements IVeltaNoTreeViewItem.InducedParenthoodLevel
    Get
      Return 1
    End Get
  End Property

  ''' <summary>
  ''' The first stored result, or Nothing before the query has run or after the results are removed.
  ''' SetQueryResults with a single result leaves exactly one.
  ''' </summary>
  Public ReadOnly Property QueryResult() As VeltaNoQueryResult
    Get
      If Me.QueryResults.Count > 0 Then
        Return Me.QueryResults(0)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property QueryResults() As List(Of VeltaNoQueryResult) Implements IVeltaNoQueryResultCarrier.QueryResults
    Get
      Return Me._QueryResults
    End Get
  End Property

  Private _LastDrawnValue As String = ""
  ''' <summary>
  ''' Draw writes the drawn text here when not drawing for selection, and the Value getter compares
  ''' it with the current query result to decide whether to run the query again.
  ''' </summary>
  Private Property LastDrawnValue() As String
    Get
      Return Me._LastDrawnValue
    End Get
    Set(ByVal value As String)
      Me._LastDrawnValue = value
    End Set
  End Property
#End Region

#Region "HitTestStuff"

  Private ReadOnly Property ShowAsUnrepresentedTerminalJunctionConnectionPort() As Boolean
    Get
      Dim ParentVeltaNoView As VeltaNoView = TryCast(Me.GetView(), VeltaNoView)

      ' Only a VeltaNoView can switch the highlight off. With any other view, the highlight
      ' stays on.
      If (Not ParentVeltaNoView Is Nothing) AndAlso (ParentVeltaNoView.HighlightUnrepresentedterminalJunctionPorts = False) Then
        Return False
      End If

      ' Beyond the view check, this is true only for a connection port with a parent terminal
      ' junction and no linked connection point, whose side on that junction has nothing
      ' connected.
      Dim ConnectionPort As VeltaNoConnectionPort = TryCast(Me.SourceVeltaNoObject, VeltaNoConnectionPort)

      Select Case True
        Case ConnectionPort Is Nothing
          Return False
        Case ConnectionPort.ParentTerminalJunction Is Nothing
          Return False
        Case ConnectionPort.LinkedConnectionPoint Is Nothing
          Dim Side As VeltaNoTerminalStrip.Sides = ConnectionPort.ParentTerminalJunction.GetSideFromPort(ConnectionPort)

          If ConnectionPort.ParentTerminalJunction.GetConnectedTo(Side, "", vbCrLf).Count > 0 Then
            Return False
          Else
            Return True
          End If
        Case Else
          Return False
      End Select
    End Get
  End Property
#End Region

#Region "RibbonStuff"
  Protected Const cstProcessQueries As String = "ProcessQueries"
  ''' <summary>
  ''' Clipboard commands are bracketed by the session's InitialiseUserFunctionCall and
  ''' CloseUserFunctionCall. Only Paste passes True as the closing call's second argument. Navigate
  ''' runs without a bracket.
  ''' </summary>
  Public Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False) Implements ElviNo.VeltaNoInterfaces.IVeltaNoMenuCaller.ExecuteFunctionCall
    Select Case RibbonItem.FunctionCall
      Case cstProcessQueries
        Call Me.SetTreeViewCellRawValueDisplay(RibbonItem)
      Case "Cut"
        Call VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("Cut", False)
        Me.Cut()
        Call VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Cut", False)
      Case "Copy"
        Call VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("Copy", False)
        Me.Copy()
        Call VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Copy", False)
      Case "Paste"
        Call VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("Paste", False)
        Me.Paste()
        Call VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Paste", True)
      Case "Delete"
        Call VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("Cut", False)
        Me.Delete()
        Call VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Cut", False)
      Case "Navigate"
        Call Me.Navigate()
    End Select
  End Sub

  ''' <summary>
  ''' Goes to the work object found by the last query when there is one. Otherwise it runs the
  ''' cell's query on the row's object: a single result is opened directly, and several results open
  ''' a selection explorer using the row's class explorer query for that query text. Cancelling or
  ''' choosing nothing in that explorer ends without navigating. Other outcomes fall back to the
  ''' row's own work object. Exceptions are swallowed, so a failed navigation does nothing.
  ''' </summary>
  Private Sub Navigate()
    Try
      Select Case True
        Case Not Me.LastQueriedWorkObject Is Nothing
          Me.LastQueriedWorkObject.Navigate(Nothing)
        Case Else
          If (Not Me.ParentRow Is Nothing) AndAlso (Not Me.ParentRow.SourceVeltaNoObject Is Nothing) Then
            Dim QueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()

            QueryResult = Me.ParentRow.SourceVeltaNoObject.ExecuteQuery(Me.QueryCell.Query, QueryResult)

            Select Case True
              Case QueryResult.ResultList.Count = 1
                Dim TargetVeltaNoWorkObject As VeltaNoWorkObject = TryCast(QueryResult.ResultList(0), VeltaNoWorkObject)

                TargetVeltaNoWorkObject.Navigate(Nothing)
                Exit Sub
              Case QueryResult.ResultList.Count > 1
                If Not Me.ParentRow.SourceVeltaNoWorkObject Is Nothing Then
                  Dim UsedExplorerQuery As VeltaNoExplorerQuery = Me.ParentRow.SourceVeltaNoWorkObject.Class.GetExplorerQueryByQuery(Me.QueryCell.Query, False)

                  If Not UsedExplorerQuery Is Nothing Then
                    If Not Me.ParentRow.SourceVeltaNoWorkObject.Session.ActiveUI Is Nothing Then
                      Dim Results As List(Of VeltaNoObject) = Me.ParentRow.SourceVeltaNoWorkObject.Session.ActiveUI.ShowExplorer(Me.ParentRow.SourceVeltaNoWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.Standard, VeltaNoInterfaces.TreeViewSetups.Selection, "", UsedExplorerQuery, True, "", False, False, False, False)
                      If (Results Is Nothing) OrElse (Results.Count = 0) Then

                        Exit Sub
                      End If
                      Dim TargetVeltaNoWorkObject As VeltaNoWorkObject = TryCast(Results(0), VeltaNoWorkObject)

                      If Not TargetVeltaNoWorkObject Is Nothing Then
                        TargetVeltaNoWorkObject.Navigate(Nothing)
                        Exit Sub
                      End If
                    End If
                  End If

                End If
            End Select
          End If

          If Not Me.ParentRow.SourceVeltaNoWorkObject Is Nothing Then
            Me.ParentRow.SourceVeltaNoWorkObject.Navigate(Nothing)
          End If
      End Select
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' The cell's own read-only state is checked first. If it is read-only, nothing is cleared even
  ''' when other selected cells are editable. Otherwise each selected grid cell with a holder that
  ''' is not read-only is set to an empty string. Items that are not grid cells and cells without a
  ''' holder are skipped.
  ''' </summary>
  Public Sub Delete()
    If Me.ReadOnly Then
      Exit Sub
    End If

    If Me.GetView() Is Nothing OrElse Me.GetView().ParentVeltaNoUI Is Nothing Then
      Exit Sub
    End If

    For Each SelectedVeltaNoUIItem In Me.GetView().ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList()
      Dim SelectedVeltaNoGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItem, VeltaNoGridCell)

      If SelectedVeltaNoGridCell Is Nothing OrElse SelectedVeltaNoGridCell.ParentRow Is Nothing Then
        Continue For
      End If

      If SelectedVeltaNoGridCell.SourceVeltaNoValueHolder Is Nothing OrElse SelectedVeltaNoGridCell.ReadOnly Then
        Continue For
      End If

      Call SelectedVeltaNoGridCell.SourceVeltaNoValueHolder.SetValue(SelectedVeltaNoGridCell.ParentRow.SourceVeltaNoObject, "", True, False)
    Next
  End Sub

  Public Sub Cut() Implements IVeltaNoTreeViewItem.Cut
    ' Copy runs before the read-only check, so cutting a read-only cell still copies it. Unlike
    ' Delete, only this cell is cleared.
    Call Me.Copy()

    If Me.ReadOnly Then
      Exit Sub
    End If

    Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, "", True, False)
  End Sub

  ''' <summary>
  ''' The clipboard and the session's object-value slot are cleared first, so an earlier object
  ''' value cannot override a later paste of plain text. The shown text goes to the clipboard.
  ''' Object and library-object holders also store their stored, unformatted value in the session
  ''' slot, which Paste then prefers. Errors are ignored.
  ''' </summary>
  Public Sub Copy() Implements IVeltaNoTreeViewItem.Copy
    Try
      My.Computer.Clipboard.Clear()
      VeltaNoGlobalStuff.Session.ClipBoard.CopiedVeltaNoObjectTypeValueHolderValue = ""

      Call My.Computer.Clipboard.SetText(Me.Value)

      If (Not Me.SourceVeltaNoValueHolder Is Nothing) AndAlso ((Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.VeltaNoObject) Or (Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.LibraryObject)) Then
        VeltaNoGlobalStuff.Session.ClipBoard.CopiedVeltaNoObjectTypeValueHolderValue = Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, False)
      End If
    Catch ex As Exception

    End Try
  End Sub

  Public Sub Paste() Implements IVeltaNoTreeViewItem.Paste
    ' Objects from a package environment and revision-locked objects refuse the paste with a
    ' message before any cell is touched.
    If (Not Me.SourceVeltaNoObject Is Nothing) AndAlso (Not Me.SourceVeltaNoObject.RootObject Is Nothing) AndAlso (Me.SourceVeltaNoObject.RootObject.Environment(True).IsPackage) Then
      VeltaNoGlobalStuff.Session.ShowMessage(Me.SourceVeltaNoObject.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    If (Not Me.SourceVeltaNoObject Is Nothing) AndAlso (Me.SourceVeltaNoObject.IsObjectRevisionLocked(Nothing, False) = VeltaNoBaseObject.RevisionLockStatuses.RevisionLocked) Then
      VeltaNoGlobalStuff.Session.ShowMessage(Me.SourceVeltaNoObject.DisplayedLabel(False) & " is revision locked.  Can't paste object.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    If Me.GetView() Is Nothing OrElse Me.GetView().ParentVeltaNoUI Is Nothing Then
      Exit Sub
    End If

    Try
      ' Each editable grid cell in the selection takes the clipboard field at its position in the
      ' selection. A non-empty session object value overrides that text for every cell.
      ' Holder-less cells only get their stored _Value replaced.
      For Each SelectedVeltaNoUIItem In Me.GetView().ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList()
        Dim SelectedVeltaNoGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItem, VeltaNoGridCell)

        If SelectedVeltaNoGridCell Is Nothing OrElse SelectedVeltaNoGridCell.ParentRow Is Nothing Then
          Continue For
        End If

        If SelectedVeltaNoGridCell.ReadOnly() Then
          Continue For
        End If

        Dim ClipBoardText As String = Me.GetClipBoardTextForCell(SelectedVeltaNoGridCell, Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems)

        If VeltaNoGlobalStuff.Session.ClipBoard.CopiedVeltaNoObjectTypeValueHolderValue.Trim() <> "" Then
          ClipBoardText = VeltaNoGlobalStuff.Session.ClipBoard.CopiedVeltaNoObjectTypeValueHolderValue
        End If

        Select Case True
          Case Not SelectedVeltaNoGridCell.SourceVeltaNoValueHolder Is Nothing
            If (SelectedVeltaNoGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Measurement) Then
              ' Measurement text has the session's unit text removed wherever it occurs, is
              ' evaluated as an expression, and is converted back to the stored format. For
              ' example, "250 mm" with units "mm" is evaluated from "250".
              Dim StringValue As String = Replace(ClipBoardText, VeltaNoGlobalStuff.Session.Units, "", 1).Trim()
              Dim SingleValue As Single = CSng(VeltaNoProperty.EvaluateExpression(StringValue, VeltaNoSetting.Types.Measurement))

              ClipBoardText = VeltaNoSetting.ConvertMeasurementValue(SingleValue)
            End If
            Call SelectedVeltaNoGridCell.SourceVeltaNoValueHolder.SetValue(SelectedVeltaNoGridCell.ParentRow.SourceVeltaNoObject, ClipBoardText, True, False)
          Case Else

            SelectedVeltaNoGridCell._Value = ClipBoardText
        End Select
      Next
    Catch ex As Exception
      ' A failure, such as text that does not evaluate as a measurement, stops the loop. Cells
      ' pasted before the failure keep their new values.
      Call VeltaNoGlobalStuff.Session.ShowMessage("Incorrect value format!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try
  End Sub

  ''' <summary>
  ''' Maps tab-separated, CRLF-separated clipboard text onto a rectangular selection. Tree-node rows
  ''' and single selections get the whole clipboard text. Otherwise the cell's offset from the
  ''' selection's leftmost column and topmost row picks the line and field. For example, a selection
  ''' spanning columns 2–3 and rows 5–6 with clipboard "a Tab b CRLF c Tab d" gives "d" to the cell
  ''' at column 3, row 6. Clipboard text with too few lines or fields gives "", and errors fall back
  ''' to the whole clipboard text.
  ''' </summary>
  Private Function GetClipBoardTextForCell(ByVal Cell As VeltaNoGridCell, ByVal SelectedVeltaNoUIItems As VeltaNoSelectedUIItemList) As String
    Try
      If Cell Is Nothing Then
        Return Nothing
      End If

      If SelectedVeltaNoUIItems Is Nothing OrElse SelectedVeltaNoUIItems.Count = 0 Then
        Return Nothing
      End If

      If Cell.ParentRow Is Nothing Then
        Return Nothing
      End If

      If Cell.ParentRow.ParentQuery Is Nothing Then
        Return Nothing
      End If

      If Cell.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
        Return My.Computer.Clipboard.GetText()
      End If

      If SelectedVeltaNoUIItems.Count = 1 Then
        Return My.Computer.Clipboard.GetText()
      End If

      Dim HorizontalShift As Integer = 0
      Dim VerticalShift As Integer = 0

      Dim FartherestLeftColumnIndex As Integer = -1
      For Each SelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList()
        Dim SelectedVeltaNoGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItem, VeltaNoGridCell)

        If Not SelectedVeltaNoGridCell Is Nothing Then
          If Not SelectedVeltaNoGridCell.Column Is Nothing Then
            If FartherestLeftColumnIndex < 0 Then
              FartherestLeftColumnIndex = SelectedVeltaNoGridCell.Column.Index
            Else
              If SelectedVeltaNoGridCell.Column.Index < FartherestLeftColumnIndex Then
                FartherestLeftColumnIndex = SelectedVeltaNoGridCell.Column.Index
              End If
            End If
          End If
        End If
      Next

      HorizontalShift = Cell.Column.Index - FartherestLeftColumnIndex

      Dim FartherestUpRowIndex As Integer = -1
      For Each SelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList()
        Dim SelectedVeltaNoGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItem, VeltaNoGridCell)

        If Not SelectedVeltaNoGridCell Is Nothing Then
          If Not SelectedVeltaNoGridCell.ParentRow Is Nothing Then
            ' Row positions come from each selected cell's own query's row list, so the shift is
            ' only meaningful within one query.
            Dim RowIndex As Integer = SelectedVeltaNoGridCell.ParentRow.ParentQuery.Rows.IndexOf(SelectedVeltaNoGridCell.ParentRow)
            If FartherestUpRowIndex < 0 Then
              FartherestUpRowIndex = RowIndex
            Else
              If RowIndex < FartherestUpRowIndex Then
                FartherestUpRowIndex = RowIndex
              End If
            End If
          End If
        End If
      Next

      VerticalShift = Cell.ParentRow.ParentQuery.Rows.IndexOf(Cell.ParentRow) - FartherestUpRowIndex

      Dim ClipBoardText As String = My.Computer.Clipboard.GetText()
      Dim ClipBoardLines() As String = ClipBoardText.Split(New String() {vbCrLf}, StringSplitOptions.None)

      If ClipBoardLines.GetUpperBound(0) < VerticalShift Then
        Return ""
      End If

      Dim ClipBoardRowText As String = ClipBoardLines(VerticalShift)
      Dim ClipBoardFields() As String = ClipBoardRowText.Split(New String() {vbTab}, StringSplitOptions.None)

      If ClipBoardFields.GetUpperBound(0) < HorizontalShift Then
        Return ""
      End If

      Return ClipBoardFields(HorizontalShift)
    Catch ex As Exception
      Return My.Computer.Clipboard.GetText()
    End Try
  End Function

  ''' <summary>
  ''' The ribbon button's checked state becomes the tree-wide raw-value switch. Cell sizes are reset
  ''' before the display is rebuilt so widths are measured again for the newly shown text.
  ''' </summary>
  Private Sub SetTreeViewCellRawValueDisplay(ByVal RibbonItem As VeltaNoRibbonItem)
    If RibbonItem.Status = VeltaNoRibbonItem.Statuses.RibbonButtonChecked Then
      Me.ParentTreeView.ShowCellRawValues = True
    Else
      Me.ParentTreeView.ShowCellRawValues = False
    End If

    Call Me.ParentTreeView.ResetAllCellSizes()
    Call Me.ParentTreeView.ResetDisplay(False)
    Call VeltaNoGlobalStuff.Session.CloseUserFunctionCall(cstProcessQueries, False)
  End Sub

  ''' <summary>
  ''' Adds the "Process property queries" toggle, which mirrors the tree's raw setting. Query cells
  ''' add their custom ribbon items with the source object as the caller, and the source object then
  ''' adds its own items. After that, Navigate (for query cells), Cut, Copy, Paste and Delete are
  ''' rebound to this cell, which must happen after the object has added them. SourceVeltaNoObject
  ''' is dereferenced, so the cell needs one here.
  ''' </summary>
  Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements IVeltaNoMenuCaller.GetRibbonTemplate
    If UIMenuAndRibbonTemplate Is Nothing Then
      UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate()
    End If

    Dim HomeRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
    Dim DisplayRibbonTabSection As VeltaNoRibbonTabSection = HomeRibbonTab.GetOrCreateSection("Display", "")
    Dim DisplayCellRawValuesRibbonItem As VeltaNoRibbonItem = DisplayRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OneCaller, True, cstProcessQueries, VeltaNoRibbonItem.Sizes.ButtonOnly, "Process property queries", Me, cstProcessQueries, False, True, Nothing, False, "")

    If Me.ParentTreeView.ShowCellRawValues = True Then
      DisplayCellRawValuesRibbonItem.Status = VeltaNoRibbonItem.Statuses.RibbonButtonChecked
    Else
      DisplayCellRawValuesRibbonItem.Status = VeltaNoRibbonItem.Statuses.RibbonButtonNotChecked
    End If

    If Me.IsQueryCell Then
      For Each CustomRibbonItem As VeltaNoCustomRibbonItem In Me.QueryCell.CustomRibbonItems.List()
        CustomRibbonItem.AddToMenuAndRibbonTemplate(CType(Me.SourceVeltaNoObject, IVeltaNoMenuCaller), UIMenuAndRibbonTemplate)
      Next
    End If

    UIMenuAndRibbonTemplate = Me.SourceVeltaNoObject.GetRibbonTemplate(UIMenuAndRibbonTemplate)

    If Me.IsQueryCell Then
      Dim NavigateRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Navigate")
      If Not NavigateRibbonItem Is Nothing Then
        NavigateRibbonItem.CallerObjects.Clear()
        Call NavigateRibbonItem.CallerObjects.Add(Me)
      End If
    End If

    Dim CutRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Cut")
    If Not CutRibbonItem Is Nothing Then
      CutRibbonItem.CallerObjects.Clear()
      Call CutRibbonItem.CallerObjects.Add(Me)
    End If

    Dim CopyRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Copy")
    If Not CopyRibbonItem Is Nothing Then
      CopyRibbonItem.CallerObjects.Clear()
      Call CopyRibbonItem.CallerObjects.Add(Me)
    End If

    Dim PasteRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Paste")
    If Not PasteRibbonItem Is Nothing Then
      PasteRibbonItem.CallerObjects.Clear()
      Call PasteRibbonItem.CallerObjects.Add(Me)
    End If

    Dim DeleteRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Delete")
    If Not DeleteRibbonItem Is Nothing Then
      DeleteRibbonItem.CallerObjects.Clear()
      Call DeleteRibbonItem.CallerObjects.Add(Me)
      ' Delete's callers end up being the selected grid cells, replacing this cell unless it is
      ' itself selected.
      Call Me.ClearNoneCellObjectsFromRibbonItemCallObject(DeleteRibbonItem.CallerObjects)
    End If

    Return UIMenuAndRibbonTemplate
  End Function

  ''' <summary>
  ''' The list is cleared and refilled with the grid cells from the current selection. It stays
  ''' empty when there is no view or parent UI.
  ''' </summary>
  Private Sub ClearNoneCellObjectsFromRibbonItemCallObject(ByRef CallerObjects As List(Of IVeltaNoMenuCaller))
    If CallerObjects Is Nothing Then
      Exit Sub
    End If

    CallerObjects.Clear()

    If Me.GetView() Is Nothing OrElse Me.GetView().ParentVeltaNoUI Is Nothing Then
      Exit Sub
    End If

    For Each SelectedVeltaNoUIItem In Me.GetView().ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList()
      Dim SelectedVeltaNoGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItem, VeltaNoGridCell)

      If SelectedVeltaNoGridCell Is Nothing Then
        Continue For
      End If

      CallerObjects.Add(SelectedVeltaNoGridCell)
    Next
  End Sub
#End Region

#Region "CellResizing"
  ''' <summary>
  ''' Non-raw types whose enum value lies between Text and File, plus ImageViewer, are measured
  ''' against their content. Other non-raw types are set to the minimum size and report no resize.
  ''' Raw cells are always measured. The result is True only when the measured size grew.
  ''' </summary>
  Public Function ResizeCellIfNeeded() As Boolean
    If Not Me.RawValue Then
      Select Case Me.Type
        Case VeltaNoSetting.Types.Text To VeltaNoSetting.Types.File, VeltaNoSetting.Types.ImageViewer
          Return Me.ResizeAccordingToValueHolderContent(False)
        Case Else
          Call Me.SetCellToMinimumSize()
      End Select
    Else
      Return Me.ResizeAccordingToValueHolderContent(False)
    End If

    Return False
  End Function

  Private Function ResizeAccordingToValueHolderContent(Optional ByVal Initialising As Boolean = False) As Boolean
    ' Hidden cells are not measured unless the call is made while initialising. Holder-less cells
    ' are never measured here.
    If (Me.Displayed = False) And (Initialising = False) Then
      Return False
    End If

    Dim Resized As Boolean = False
    Dim ListArrowOffset As Integer

    If Me.SourceVeltaNoValueHolder Is Nothing Then
      Return False
    End If

    If Not Me.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.None Then
      ' List holders reserve 20 px for the drop-down arrow.
      ListArrowOffset = 20
    End If

    Me.CellTextSize = Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(Me.Value, Me.CellFont)

    ' The new size is the text size plus the arrow offset in width and 5 px in height, and lists
    ' are widened to their widest item. For example, text 70 px wide in a list cell gives 90; with
    ' a widest item of 110 it becomes 110. Width and height only grow here.
    Dim CellNewWidth As Integer = Me.CellTextSize.Width + ListArrowOffset
    Dim CellNewHeight As Integer = Me.CellTextSize.Height + 5

    If Not Me.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.None Then
      Dim WidestListItem As Integer

      WidestListItem = Me.GetWidestListItem(Me.SourceVeltaNoValueHolder, Me.CellFont, Me.ParentRow.SourceVeltaNoObject)

      If CellNewWidth < WidestListItem Then
        CellNewWidth = WidestListItem
      End If

    End If

    If Me.Width < CellNewWidth Then
      ' Setting Width writes the column width, and the row then records this cell as a widest
      ' candidate.
      Me.Width = CellNewWidth
      Call Me.ParentRow.SetWidestTextCell(Me)
      Resized = True

      If Me.Column.Width < CellNewWidth Then
        Me.Column.Width = CellNewWidth
      End If
    End If


    If Me.Height < CellNewHeight Then
      Me.Height = CellNewHeight
      Call Me.ParentRow.SetHighestTextCell(Me)
      Resized = True
    End If

    Return Resized
  End Function

  ''' <summary>
  ''' The result is cached by the holder's raw list text. Each item is measured with the given font
  ''' plus 20 px for the arrow, so items of 40 and 75 px give 95. An empty list stores and returns
  ''' 0.
  ''' </summary>
  Public Function GetWidestListItem(ByVal ValueHolder As IVeltaNoValueHolder, ByVal CellFont As System.Drawing.Font, ByVal ReferencedParent As VeltaNoObject) As Integer
    Dim WidestItem As Integer

    If WidestListItemPerValueHolder.ContainsKey(ValueHolder.RawList(True)) Then
      Return WidestListItemPerValueHolder.Item(ValueHolder.RawList(True))
    End If

    For Each ListItem In ValueHolder.List(ReferencedParent)
      Dim ThisItemWidth As Integer

      If Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
        ThisItemWidth = VeltaNoCommonControlTools.MeasureText(ListItem, CellFont).Width + 20
      Else
        ThisItemWidth = Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(ListItem, CellFont).Width + 20
      End If

      If WidestItem < ThisItemWidth Then
        WidestItem = ThisItemWidth
      End If
    Next

    WidestListItemPerValueHolder.Add(ValueHolder.RawList(True), WidestItem)

    Return WidestItem
  End Function

  ''' <summary>
  ''' Measures the shown text with 5 px of padding in each direction. Width and column width only
  ''' grow. A taller text reports this cell to the row as the highest cell and counts as a resize.
  ''' </summary>
  Public Function ResizeAccordingToValue() As Boolean
    Me.CellTextSize = Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(Me.Value, Me.CellFont)

    Dim Resized As Boolean
    Dim NewWidth As Integer = Me.CellTextSize.Width + 5
    Dim NewHeight As Integer = Me.CellTextSize.Height + 5

    If Me.Width < NewWidth Then
      Me.Width = NewWidth
      Call Me.ParentRow.SetWidestTextCell(Me)
      Resized = True
    End If

    If Me.Height < NewHeight Then
      Call Me.ParentRow.SetHighestTextCell(Me)
      Resized = True
    End If
    If Me.Column.Width < NewWidth Then
      Me.Column.Width = NewWidth
    End If
    Return Resized
  End Function

  ''' <summary>
  ''' The width setter writes the column, and the height setter follows the expanded or collapsed
  ''' rules, so neither is written straight onto this cell.
  ''' </summary>
  Public Sub SetCellToMinimumSize()
    Me.Width = Me.ParentTreeView.MinimumColumnWidth
    Me.Height = Me.ParentTreeView.MinimumRowHeight
  End Sub
#End Region

#Region "DrawingCellItems"
  Public Sub DrawDraggedOver(ByVal GridGraphics As System.Drawing.Graphics) Implements IVeltaNoTreeViewItem.DrawDraggedOver
    GridGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias

    Dim NewLocation As New Drawing.Rectangle

    NewLocation = DraggedOverArea
    ' Cell coordinates are unscrolled, so the vertical scroll offset is subtracted before drawing,
    ' as in every drawing method below.
    NewLocation.Y -= Me.ParentTreeView.VerticalOffSet

    GridGraphics.DrawRectangle(Me.ParentTreeView.DragOverPen, NewLocation)
  End Sub

  Public Sub DrawSelected(ByVal GridGraphics As System.Drawing.Graphics, ByVal BackColor As System.Drawing.Color, Optional ByVal Delta As System.Drawing.Point = Nothing) Implements IVeltaNoTreeViewItem.DrawSelected
    ' BackColor and Delta are not used; the cell is redrawn with the selection background.
    Me.Draw(GridGraphics, True, False)
  End Sub

  ''' <summary>
  ''' Painting is skipped when the tree view reports that no display reset is needed. Tree-node rows
  ''' draw only expanded, displayed cells, and grid rows skip hidden columns unless hidden columns
  ''' are shown. Painting runs in order: header, background, column (grid rows, own graphics only),
  ''' drop-down strip, borders, then check box, colour swatch, text or bridge lines.
  ''' </summary>
  Public Overloads Function Draw(Optional ByVal GridGraphics As System.Drawing.Graphics = Nothing, Optional ByVal ForSelection As Boolean = False, Optional ByVal RefreshObject As Boolean = False) As Drawing.Graphics
    If Me.ParentTreeView.ShouldResetDisplay(True) = False Then
      Return GridGraphics
    End If

    If Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
      If (Me.ParentRow.FieldsExpanded = False) Or (Me.Displayed = False) Then
        Return GridGraphics
      End If
    Else
      If (Me.Column.Hidden = True) And (Me.Column.ParentQuery.ShowHiddenColumns = False) Then
        Return GridGraphics
      End If
    End If

    If RefreshObject Then
      ' With RefreshObject the holder is fetched again as an object. When that object no longer
      ' exists, the cell removes itself and draws nothing.
      Dim RefreshedObject As VeltaNoObject = DirectCast(Me._SourceVeltaNoValueHolder, VeltaNoObject).RefreshObject()

      If RefreshedObject Is Nothing Then
        Me._SourceVeltaNoValueHolder = Nothing
        Call Me.Remove()
        Return GridGraphics
      Else
        Me._SourceVeltaNoValueHolder = DirectCast(RefreshedObject, IVeltaNoValueHolder)
      End If
    End If

    Dim GraphicsCreated As Boolean = False

    ' Without a caller's Graphics the cell paints into the tree view's BackgroundImage. It then
    ' invalidates only its own region and forces an Update. Owned graphics are disposed and
    ' Nothing is returned; a caller's Graphics is returned undisposed so it can keep drawing.
    If GridGraphics Is Nothing Then
      GraphicsCreated = True

      GridGraphics = System.Drawing.Graphics.FromImage(Me.ParentTreeView.BackgroundImage)

      GridGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighSpeed
    End If

    Call Me.DrawHeaderCell(GridGraphics)
    Call Me.DrawBackGround(GridGraphics, ForSelection)

    If GraphicsCreated = True And Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
      Call Me.Column.Draw(GridGraphics, False)
    End If

    If (Not Me.SourceVeltaNoValueHolder Is Nothing) Then
      If Not Me.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.None Then
        Call Me.DrawList(GridGraphics)
      End If
    End If

    If Me.ParentRow.FieldsExpanded AndAlso Me.Displayed() Then
      Call Me.DrawBorders(GridGraphics)
    End If

    If Not Me.IsBridgeCell Then
      Select Case True
        ' Check boxes and colour swatches are drawn only in non-raw mode; raw cells show their
        ' stored text instead.
        Case (Me.Type = VeltaNoSetting.Types.Checkbox) And Not Me.RawValue
          Call Me.DrawCheckBox(GridGraphics)
        Case (Me.Type = VeltaNoSetting.Types.Color) And Not Me.RawValue
          Call Me.DrawColor(GridGraphics)
        Case Else
          Dim CellDrawArea As New System.Drawing.Rectangle
          CellDrawArea = CellArea(False)

          CellDrawArea.Y -= Me.ParentTreeView.VerticalOffSet

          ' Nothing for the Color structure gives Color.Empty, and DrawText does not use its
          ' BackColor argument.
          Call Me.DrawText(GridGraphics, Me.Value, Me.CellFont, Me.ForeColor, Nothing, CellDrawArea, Me.CellTextSize, Me.TextAlign)
          If Not ForSelection Then
            Me.LastDrawnValue = Me.Value
          End If
      End Select
    Else
      Call Me.DrawBridgeLines(GridGraphics, False)

      ' Bridge cells are also queued on the tree view's BridgeCellsToDraw list after their lines
      ' are drawn with dots.
      Me.ParentTreeView.BridgeCellsToDraw.Add(Me)
    End If

    If GraphicsCreated Then
      Me.ParentTreeView.Invalidate(VeltaNoControlDisplayTools.GetGridItemRegion(Me))
      Me.ParentTreeView.Update()
      GridGraphics.Dispose()
      Return Nothing
    Else
      Return GridGraphics
    End If
  End Function

  Public Sub DrawBridgeLines(ByVal GridGraphics As System.Drawing.Graphics, Optional ByVal NoDots As Boolean = False)
    For Each OneTerminalBridgeLine In Me.BridgeLines
      Call OneTerminalBridgeLine.Draw(GridGraphics, NoDots)
    Next
  End Sub


  ''' <summary>
  ''' Grid rows return at once, so the condition below only holds for expanded tree-node rows. It
  ''' fills the label box, writes the column's header text, and outlines the box.
  ''' </summary>
  Private Sub DrawHeaderCell(ByVal GridGraphics As System.Drawing.Graphics)
    If Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
      Exit Sub
    End If

    Dim Blackpen As New Drawing.Pen(Me.ParentTreeView.CellHeaderBorderColor, 1)

    If Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow And Me.ParentRow.ParentQuery.Rows.IndexOf(Me.ParentRow) = 0 Or Me.ParentRow.FieldsExpanded Then
      Dim Lightbrush As New Drawing.SolidBrush(Me.ParentTreeView.CellHeaderBackColor)
      Dim NewArea As New System.Drawing.Rectangle

      NewArea = Me.CellHeaderArea
      NewArea.Y -= Me.ParentTreeView.VerticalOffSet

      GridGraphics.FillRectangle(Lightbrush, NewArea)

      Call Me.DrawText(GridGraphics, Me.Column.HeaderText, Me.Column.HeaderFont, Me.Column.ForeColor, BackColor, NewArea, Me.Column.HeaderTextSize, Me.Column.HeaderTextAlign)

      If Me.ParentRow.FieldsExpanded Then
        GridGraphics.DrawRectangle(Blackpen, NewArea.Left, NewArea.Top, NewArea.Width, NewArea.Height)
      End If
      Lightbrush.Dispose()
    End If
    Blackpen.Dispose()
  End Sub

  Private Sub DrawBackGround(ByVal GridGraphics As System.Drawing.Graphics, ByVal ForSelection As Boolean)
    ' Fills the cell with BackColor(ForSelection), which also updates the stored back colour.
    ' Smoothing is set to Default for a crisp fill and then set back to AntiAlias for the text and
    ' images drawn afterwards.
    Dim SolidBrush As New Drawing.SolidBrush(BackColor(ForSelection))
    Dim RectangleHighLight As New Drawing.Rectangle
    GridGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.Default

    RectangleHighLight = Me.CellArea(ForSelection)
    RectangleHighLight.Y -= Me.ParentTreeView.VerticalOffSet
    GridGraphics.FillRectangle(SolidBrush, RectangleHighLight)

    GridGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
    SolidBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Tree-node rows get a full outline. Grid rows get the optional grid lines, dark left and right
  ''' edges, and a bottom edge only on the query's last row, so rows above share the next row's top.
  ''' </summary>
  Private Sub DrawBorders(ByVal GridGraphics As System.Drawing.Graphics)
    GridGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.Default
    Dim Blackpen As New Drawing.Pen(Me.ParentTreeView.CellHeaderBorderColor, 1)

    If Me.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
      Dim Graypen As New Drawing.Pen(Me.ParentTreeView.CellHeaderBorderColor, 1)
      GridGraphics.DrawRectangle(Graypen, Me.Left, Me.Top - Me.ParentTreeView.VerticalOffSet, Me.Width, Me.Height)
      Graypen.Dispose()
      Blackpen.Dispose()
    Else
      Dim Graypen As New Drawing.Pen(Me.ParentTreeView.GridLineColor, Me.ParentTreeView.GridLineWidth)

      If Me.ParentTreeView.ShowVerticalGridLines = True Then
        Dim VerticalTop As New Point(Me.Left, Me.Top - Me.ParentTreeView.VerticalOffSet)
        Dim VerticalBottom As New Point(Me.Left, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
        GridGraphics.DrawLine(Graypen, VerticalTop, VerticalBottom)
      End If

      If Me.ParentTreeView.ShowHorizontalGridLines = True Then
        Dim HorizontalLeft As New Point(Me.Left, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
        Dim HorizontalRight As New Point(Me.Right, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
        GridGraphics.DrawLine(Graypen, HorizontalLeft, HorizontalRight)
      End If

      Dim TopLeft As New Point(Me.Left, Me.Top - Me.ParentTreeView.VerticalOffSet)
      Dim BottomLeft As New Point(Me.Left, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
      GridGraphics.DrawLine(Blackpen, TopLeft, BottomLeft)

      TopLeft = New Point(Me.Right, Me.Top - Me.ParentTreeView.VerticalOffSet)
      BottomLeft = New Point(Me.Right, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
      GridGraphics.DrawLine(Blackpen, TopLeft, BottomLeft)

      If Me.ParentRow.ParentQuery.Rows.IndexOf(Me.ParentRow) = Me.ParentRow.ParentQuery.Rows.Count - 1 Then
        TopLeft = New Point(Me.Left, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
        BottomLeft = New Point(Me.Right, Me.Bottom - Me.ParentTreeView.VerticalOffSet)
        GridGraphics.DrawLine(Blackpen, TopLeft, BottomLeft)
      End If

      Graypen.Dispose()
      Blackpen.Dispose()
    End If

    GridGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
  End Sub

  ''' <summary>
  ''' The right edge is drawn only for the query's farthest column, so neighbouring cells do not
  ''' draw their shared edge twice.
  ''' </summary>
  Public Sub DrawSideBorders(ByVal GridGraphics As System.Drawing.Graphics)
    Dim GrayBrush As New Drawing.SolidBrush(Me.ParentTreeView.GridLineColor)
    Dim GrayPen As New Drawing.Pen(GrayBrush, 1)

    GridGraphics.DrawLine(GrayPen, New Point(Me.Left, Me.Top - Me.ParentTreeView.VerticalOffSet), New Point(Me.Left, Me.Bottom - Me.ParentTreeView.VerticalOffSet))

    If Me.ParentRow.ParentQuery.FarthestColumn Is Me.Column Then
      GridGraphics.DrawLine(GrayPen, New Point(Me.Right, Me.Top - Me.ParentTreeView.VerticalOffSet), New Point(Me.Right, Me.Bottom - Me.ParentTreeView.VerticalOffSet))
    End If

    GrayPen.Dispose()
    GrayBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Whitespace-only text draws nothing, and a zero text height triggers a new measurement through
  ''' the form. The text is drawn at a computed point and is not clipped, so text wider than the
  ''' area runs past it. For example, an area with top 40 and height 20 and text 13 px high in a
  ''' Middle alignment gives Y = 40 + CInt(3.5) = 44. Left alignment adds 1 px, and right alignment
  ''' leaves 1 px before the edge.
  ''' </summary>
  Public Sub DrawText(ByVal GridGraphics As Drawing.Graphics, ByVal TextValue As String, ByVal TextFont As System.Drawing.Font, ByVal TextColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal TextArea As System.Drawing.Rectangle, ByVal TextSize As Size, ByVal TextAlignment As System.Drawing.ContentAlignment)
    If TextValue.Trim() = "" Then
      Exit Sub
    End If

    If TextSize.Height = 0 Then
      TextSize = Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(TextValue, TextFont)
    End If

    Dim NewTextArea As New Drawing.Rectangle

    NewTextArea.Height = TextSize.Height
    NewTextArea.Width = TextSize.Width

    Select Case TextAlignment
      Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
        NewTextArea.Y = TextArea.Top
      Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
        NewTextArea.Y = TextArea.Top + CInt((TextArea.Height - TextSize.Height) / 2)
      Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
        NewTextArea.Y = TextArea.Top + (TextArea.Height - TextSize.Height)
    End Select

    Select Case TextAlignment
      Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
        NewTextArea.X = TextArea.Left + 1
      Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
        NewTextArea.X = TextArea.Left + CInt((TextArea.Width - TextSize.Width) / 2)
      Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
        NewTextArea.X = TextArea.Left + (TextArea.Width - TextSize.Width) - 1
    End Select


    Dim Bluebrush As New Drawing.SolidBrush(TextColor)

    Call GridGraphics.DrawString(TextValue, TextFont, Bluebrush, NewTextArea.X, NewTextArea.Y)
    Bluebrush.Dispose()
  End Sub

  Private Sub DrawCheckBox(ByVal GridGraphics As System.Drawing.Graphics)
    Try

      ' The icon must be set before CheckBoxArea is read, because that area is empty while the
      ' icon is Nothing. A value that is not cstVeltaNoTRUE after trimming and upper-casing
      ' draws unchecked. A missing icon is swallowed by the catch.
      If Me.Value.Trim().ToUpper() = VeltaNoObject.cstVeltaNoTRUE Then
        Me.CheckBoxIcon = VeltaNoForm.StandardModeUIIcons.Item("Checked")
      Else
        Me.CheckBoxIcon = VeltaNoForm.StandardModeUIIcons.Item("CheckBox")
      End If

      ' CheckBoxArea is read only after the icon is set, then shifted by the scroll offset.
      Dim DrawBox As New Drawing.Rectangle
      DrawBox = CheckBoxArea
      DrawBox.Y -= Me.ParentTreeView.VerticalOffSet
      Call GridGraphics.DrawImage(Me.CheckBoxIcon, DrawBox)
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Paints the drop-down strip light grey with a dark outline and places a 10 by 10 icon in it.
  ''' The icon is centred across the icon width and sits 5 px below the strip's top; an icon width
  ''' of 16 gives a left offset of 3.
  ''' </summary>
  Private Sub DrawList(ByVal GridGraphics As Drawing.Graphics)
    Dim ListBrush As New System.Drawing.SolidBrush(Color.LightGray)

    Dim DropDownRectangle As New Drawing.Rectangle
    DropDownRectangle = Me.DropDownArea
    DropDownRectangle.Y -= Me.ParentTreeView.VerticalOffSet

    GridGraphics.FillRectangle(ListBrush, DropDownRectangle)
    ListBrush.Dispose()

    Dim ListPen As New System.Drawing.Pen(System.Drawing.Color.FromArgb(255, 78, 78, 78), 1)

    GridGraphics.DrawRectangle(ListPen, DropDownRectangle)

    ListPen.Dispose()

    Dim Image As Drawing.Image
    Dim ImageSize As Drawing.Size
    Dim ImageTopLeft As Drawing.Point
    Dim ImageRect As Drawing.Rectangle

    Image = Me.ParentTreeView.DropDownIcon
    ImageSize = New Drawing.Size(10, 10)
    ImageTopLeft = New Drawing.Point(DropDownRectangle.Left + CInt((Me.ParentTreeView.DropDownIconWidth - ImageSize.Width) / 2), DropDownRectangle.Top + CInt(ImageSize.Height / 2))
    ImageRect = New Drawing.Rectangle(ImageTopLeft, ImageSize)
    GridGraphics.DrawImage(Image, ImageRect)
  End Sub

  Private Sub DrawColor(ByVal GridGraphics As Drawing.Graphics)
    Dim ValueBrush As Drawing.SolidBrush
    Try
      ' The stored value is read as a signed ARGB integer, the same form the colour dialog writes
      ' with ToArgb().ToString(). A value that cannot be converted paints white.
      ValueBrush = New Drawing.SolidBrush(Color.FromArgb(CInt(Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, True))))
    Catch ex As Exception
      ValueBrush = New Drawing.SolidBrush(Color.White)
    End Try

    Dim ColorRectangle As New Drawing.Rectangle
    ColorRectangle = Me.ColorDisplayArea
    ColorRectangle.Y -= Me.ParentTreeView.VerticalOffSet

    GridGraphics.FillRectangle(ValueBrush, ColorRectangle)
    ValueBrush.Dispose()

    Dim Graypen As Drawing.Pen

    Graypen = New Drawing.Pen(Color.FromArgb(255, 78, 78, 78), 1)
    GridGraphics.DrawRectangle(Graypen, ColorRectangle)
    Graypen.Dispose()
  End Sub

  ''' <summary>
  ''' Hidden cells are never hit; otherwise the shared hit test is applied to the cell's item area.
  ''' </summary>
  Public Overloads Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem Implements IVeltaNoUIItem.HitTest
    If Me.Displayed = False Then
      Return Nothing
    End If

    If VeltaNoCommonControlTools.HitTest(MousePosition, Me) Then
      Return Me
    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' A double-click on a cell without a source object selects the row and stops, except for query
  ''' cells that allow editing or carry custom ribbon items, which select the cell and continue.
  ''' Editable cells then open an editor or dialog according to their value type. Link handling
  ''' follows and does not depend on the ReadOnly check. A double-click finally selects the cell
  ''' and, with the right button, shows the form's contextual menu. Exceptions are swallowed.
  ''' </summary>
  Public Sub SubHitTest(ByVal MousePosition As System.Drawing.Point, ByVal MouseAction As VeltaNoInterfaces.MouseActions, ByVal MouseButton As System.Windows.Forms.MouseButtons) Implements IVeltaNoUIItem.SubHitTest
    Try


      If MouseAction = MouseActions.DoubleClick Then
        If Me.SourceVeltaNoObject Is Nothing Then
          Select Case True
            Case Me.IsQueryCell
              If Not Me.QueryCell.AllowEdit AndAlso Me.QueryCell.CustomRibbonItems.Count = 0 Then
                Me.ParentRow.Selected = True

                Exit Sub
              Else
                Me.Selected = True
              End If
            Case Else
              Me.ParentRow.Selected = True

              Exit Sub
          End Select
        End If
      End If

      If Not Me.ReadOnly Then
        Select Case True
          ' Any editable raw cell opens the plain text editor on mouse-down, whatever its type.
          Case (MouseAction = MouseActions.MouseDown) And Me.RawValue
            Call Me.ShowTextValueEditor(False)

            Exit Sub
          Case Me.SourceVeltaNoValueHolder Is Nothing
            Exit Sub
          Case Else
            Select Case Me.SourceVeltaNoValueHolder.ValueType
              Case VeltaNoSetting.Types.Checkbox
                ' The box toggles only on a double-click inside it; a double-click elsewhere in
                ' the cell continues to the selection step.
                If MouseAction = MouseActions.DoubleClick Then
                  If Me.ProcessCheckBoxHitTest(MousePosition) Then
                    Exit Sub
                  End If
                End If
              Case VeltaNoSetting.Types.Color
                If MouseAction = MouseActions.MouseDown Then
                  Dim ColorDiag As New System.Windows.Forms.ColorDialog
                  ColorDiag.AllowFullOpen = True
                  ColorDiag.FullOpen = True
                  Try
                    ColorDiag.Color = Color.FromArgb(CInt(Me.Value))
                  Catch ex As Exception
                    ColorDiag.Color = Color.FromArgb(255, 78, 78, 78)
                  End Try

                  ' Custom colours are shared through VeltaNoForm and written back below even
                  ' when the dialog is cancelled.
                  ColorDiag.CustomColors = VeltaNoForm.CustomColors

                  ' The colour is stored as a signed ARGB integer string, which DrawColor and the
                  ' Value-based dialog seed read back.
                  If ColorDiag.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
                    InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue", False)

                    Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, ColorDiag.Color.ToArgb().ToString(), True, False)
                    Call Me.SourceVeltaNoObject.Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue", False)
                  End If

                  VeltaNoForm.CustomColors = ColorDiag.CustomColors
                End If

              Case VeltaNoSetting.Types.Table
                If MouseAction = MouseActions.MouseDown Then
                  Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
                End If
              Case VeltaNoSetting.Types.List
                If MouseAction = MouseActions.MouseDown Then
                  Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
                End If
              Case VeltaNoSetting.Types.File
                If MouseAction = MouseActions.MouseDown Then
                  Dim FileDiag As New System.Windows.Forms.FolderBrowserDialog
                  ' The folder dialog starts from the cell's current text, and a confirmed choice
                  ' is stored as the new value.
                  FileDiag.SelectedPath = Me.Value

                  If FileDiag.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
                    InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue", False)

                    Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, FileDiag.SelectedPath, True, False)

                    Call Me.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue", True)
                  End If
                End If
              Case VeltaNoSetting.Types.Document, VeltaNoSetting.Types.ImageViewer
                If MouseAction = MouseActions.MouseDown Then
                  Dim FilePath As String = VeltaNoGlobalStuff.Session.ActiveUI.ShowOpenFileDialog("", Me.Value, "")

                  ' The open-file dialog returns Nothing when cancelled, and the value is then
                  ' left unchanged.
                  If Not FilePath Is Nothing Then
                    InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue", False)

                    Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, FilePath, True, False)
                    Call Me.ParentTreeView.ResetDisplay(False)

                    Call Me.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue", True)
                  End If
                End If
              Case VeltaNoSetting.Types.Boolean
                If MouseAction = MouseActions.MouseDown Then
                  Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
                End If

                If MouseAction = MouseActions.DoubleClick Then
                  Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
                End If
              ' Mouse-down opens the editor, in drop-down mode when the click hits the arrow
              ' strip. A double-click opens it only when it lands on the strip.
              Case VeltaNoSetting.Types.Text, VeltaNoSetting.Types.Numeric, VeltaNoSetting.Types.Measurement
                If MouseAction = MouseActions.MouseDown Then
                  Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
                ElseIf (MouseAction = MouseActions.DoubleClick) And Me.ProcessDropDownHitTest(MousePosition) Then
                  Call Me.ShowTextValueEditor(True)
                End If
              Case VeltaNoSetting.Types.VeltaNoObject
                If MouseAction = MouseActions.MouseDown Then
                  ' The explorer picker returns the chosen object's path, or the current value
                  ' when nothing single is chosen, and that result is written back.
                  Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, Me.ProcessVeltaNoObjectDoubleClick(), True, False)
                End If
            End Select

        End Select
      End If

      If (Not Me.SourceVeltaNoValueHolder Is Nothing) AndAlso (Me.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Link) Then
        Select Case True
          ' A double-click outside the arrow strip, without Ctrl, on a non-raw link opens the
          ' normalised link with the system's default handler. Start failures are shown as a
          ' message.
          Case (MouseAction = MouseActions.DoubleClick AndAlso Not Me.ProcessDropDownHitTest(MousePosition)) And Not My.Computer.Keyboard.CtrlKeyDown() And Not Me.RawValue
            Dim WebLink As String = VeltaNoSetting.GetFullyNormalisedLinkValue(Me.ParentRow.SourceVeltaNoObject, Me.SourceVeltaNoValueHolder)

            If WebLink <> "" Then
              Try
                Process.Start(WebLink)
              Catch ex As Exception
                VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
              End Try
            End If
          ' Clicking a raw link, or Shift-double-clicking one, keeps the raw text shown through
          ' ShowRawWebLink. The cell is then resized to that text and redrawn before the editor
          ' opens.
          Case (Me.RawValue) AndAlso (MouseAction = MouseActions.MouseDown) AndAlso (Not Me.ReadOnly)

            Me.ShowRawWebLink = True

            Call Me.ResizeAccordingToValue()
            Call Me.ParentTreeView.ResetDisplay(False)
            Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
          Case (MouseAction = MouseActions.DoubleClick) AndAlso (My.Computer.Keyboard.ShiftKeyDown) AndAlso (Not Me.ReadOnly)

            Me.ShowRawWebLink = True

            Call Me.ResizeAccordingToValue()
            Call Me.ParentTreeView.ResetDisplay(False)
            Call Me.ShowTextValueEditor(Me.ProcessDropDownHitTest(MousePosition))
        End Select
      End If

      If MouseAction = MouseActions.DoubleClick Then
        Call Me.SetSelection()

        If MouseButton = System.Windows.Forms.MouseButtons.Right Then
          Me.ParentRow.ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.RibbonTemplate().GetContextualMenu().Show(System.Windows.Forms.Cursor.Position())
        End If
      End If
    Catch ex As Exception

    End Try

  End Sub

#Region "SettingsSpecificCallBacks"
  ''' <summary>
  ''' Starts from the session as the explorer root. For property definitions the root is the first
  ''' result of the definition's RootQuery run on the row's object, and the named explorer query of
  ''' that root is used when it exists. One selection returns its hierarchical path. No selection
  ''' keeps the current value, and several selections show a message and keep it.
  ''' </summary>
  Private Function ProcessVeltaNoObjectDoubleClick() As String
    Dim ReturnValue As String = Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, False)
    Dim VeltaNoObjectTreeSource As VeltaNoObject = VeltaNoGlobalStuff.Session
    Dim ExplorerQuery As VeltaNoExplorerQuery = Nothing

    Dim SourcePropertyDefinition As VeltaNoPropertyDefinition = TryCast(Me.SourceVeltaNoValueHolder, VeltaNoPropertyDefinition)

    If Not SourcePropertyDefinition Is Nothing Then
      Dim TargetQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()

      TargetQueryResult = Me.ParentRow.SourceVeltaNoObject.ExecuteQuery(SourcePropertyDefinition.RootQuery, TargetQueryResult)

      If TargetQueryResult.ResultList.Count > 0 Then
        VeltaNoObjectTreeSource = CType(TargetQueryResult.ResultList(0), VeltaNoObject)

        TargetQueryResult.Remove()
      End If

      If VeltaNoObjectTreeSource.ExplorerQueries(Nothing).ContainsKey(SourcePropertyDefinition.ExplorerQueryName) Then
        ExplorerQuery = VeltaNoObjectTreeSource.ExplorerQueries(Nothing)(SourcePropertyDefinition.ExplorerQueryName)
      End If
    End If


    Dim Results As List(Of VeltaNoObject) = Me.ParentTreeView.GetView.ParentVeltaNoForm.ShowExplorer(VeltaNoObjectTreeSource, VeltaNoInterfaces.VeltaNoViewSetups.None, VeltaNoInterfaces.TreeViewSetups.Selection, "", ExplorerQuery, True, "", False, False, False, False)

    If Not Results Is Nothing Then
      Select Case Results.Count
        Case 0
          'Do nothing.
        Case 1
          ReturnValue = Results(0).HierarchicalPathByString()
        Case Else
          Me.ParentTreeView().GetView.ParentVeltaNoForm.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoGridCell_ProcessVeltaNoObjectDoubleClick"))
      End Select
    End If

    Return ReturnValue
  End Function

  ''' <summary>
  ''' Returning True tells SubHitTest the click was handled. Only clicks inside CheckBoxArea toggle
  ''' the value.
  ''' </summary>
  Private Function ProcessCheckBoxHitTest(ByVal MousePosition As System.Drawing.Point) As Boolean
    If VeltaNoCommonControlTools.HitTest(MousePosition, Me.CheckBoxArea) Then
      Call Me.SourceVeltaNoObject.Session.InitialiseUserFunctionCall("VeltaNoGridCell.ProcessCheckBoxHitTest", False)

      Dim CurrentCheckBoxValue As String = Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, True)

      ' Only an exact cstVeltaNoTRUE counts as checked. Any other value, empty included, becomes
      ' cstVeltaNoTRUE.
      If CurrentCheckBoxValue = VeltaNoObject.cstVeltaNoTRUE Then
        Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, VeltaNoObject.cstVeltaNoFALSE, True, False)
      Else
        Call Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, VeltaNoObject.cstVeltaNoTRUE, True, False)
      End If

      Call VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Cell CheckBoxArea box clicked", False)
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Holders without a list have no strip, so their clicks never count as drop-down clicks.
  ''' </summary>
  Private Function ProcessDropDownHitTest(ByVal MousePosition As System.Drawing.Point) As Boolean
    If Me.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.None Then
      Return False
    Else
      Return VeltaNoCommonControlTools.HitTest(MousePosition, Me.DropDownArea)
    End If
  End Function

#End Region

  Public Sub SetSelection()
    Me.Selected = True
  End Sub

  ''' <summary>
  ''' The bottom-right corner, used for the grid's overall extent.
  ''' </summary>
  Public Function GetFartherestDimensions() As System.Drawing.Point
    Dim ReturnValue As System.Drawing.Point

    ReturnValue = New Drawing.Point(Me.Right, Me.Bottom)
    Return ReturnValue
  End Function

#Region "TextEditors"
  ''' <summary>
  ''' Read-only cells do not open the editor. The tree view's single TextValueEditor is set up for
  ''' this cell.
  ''' </summary>
  Public Sub ShowTextValueEditor(Optional ByVal DropDownClicked As Boolean = False)
    If Not Me.ReadOnly Then
      Me.ParentTreeView.TextValueEditor.InitialiseValueEditor(Me, DropDownClicked)
    End If
  End Sub

#End Region

#Region "ToolTips"
  Public Sub SetGridToolTip() Implements IVeltaNoUIItem.SetGridToolTip
    Call Me.ParentTreeView.ResetToolTip(Me)
  End Sub
#End Region
#End Region

#Region "Scroll"
  ''' <summary>
  ''' Clears every cached position and size together with the cached read-only answer and back
  ''' colour. The measured text size and the font are kept.
  ''' </summary>
  Public Sub ResetPositions() Implements IVeltaNoTreeViewItem.ResetPositions
    Me._LeftCalculated = False
    Me._TopCalculated = False
    Me._WidthCalculated = False
    Me._HeightCalculated = False
    Me._ReadOnlyCalculated = False
    Me._BackColorCashed = False
  End Sub

  ''' <summary>
  ''' Marks the caches as valid with whatever values they hold, so it must follow a pass that has
  ''' computed them, as CalculateArea does.
  ''' </summary>
  Public Sub FreezeCalculatedPositions() Implements IVeltaNoTreeViewItem.FreezeCalculatedPositions
    Me._LeftCalculated = True
    Me._TopCalculated = True
    Me._WidthCalculated = True
    Me._HeightCalculated = True
  End Sub

  Private Sub CalculateArea()
    ' Reading each property fills its cache before the caches are frozen.
    Dim CellLeft As Integer = Left
    Dim CellTop As Integer = Top
    Dim CellWidth As Integer = Width
    Dim CellHeight As Integer = Height

    Me.FreezeCalculatedPositions()
  End Sub
#End Region

#Region "CellRemoval"
  Public Sub Remove() Implements IVeltaNoTreeViewItem.Remove
    ' Deselecting runs first, while the row is still set, because the selection lookup reaches the
    ' view through ParentRow. The holder is cleared last, which also drops the change-event
    ' subscription.
    Selected = False

    If Me.ParentRow.Cells.Contains(Me) Then
      Me.ParentRow.Cells.Remove(Me)
    End If

    Me._ParentRow = Nothing

    If Me.Column.UnorderedCells.Contains(Me) Then
      Me.Column.RemoveCellIfNeeded(Me)
    End If

    Me._Column = Nothing
    Me._SourceVeltaNoValueHolder = Nothing
  End Sub
#End Region


#Region "UpdateCellFromEvaluatedVeltaNoValueHolder"
  Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements IVeltaNoTreeViewItem.Refresh
    ' Nothing happens while the session suspends refreshes.
    If Not VeltaNoGlobalStuff.Session.SuspendRefresh Then
      Select Case True
        Case Me.IsQueryCell
          ' Dropping the results makes the next Value read run the query again.
          Call Me.RemoveQueryResults(Nothing)
        Case Not Me.SourceVeltaNoObject Is Nothing
          ' A source object that no longer exists removes the cell; otherwise the holder is
          ' replaced by the fetched object.
          Dim RefreshedObject As VeltaNoObject = Me.SourceVeltaNoObject.RefreshObject()

          If RefreshedObject Is Nothing Then
            Me.Remove()

            Exit Sub
          Else
            Me._SourceVeltaNoValueHolder = DirectCast(RefreshedObject, IVeltaNoValueHolder)
          End If
        Case Not Me.IsQueryCell
          ' Cells with neither a query nor a source object return here, before their caches are
          ' reset.
          Exit Sub
      End Select

      Me.ResetPositions()

      If Redraw Then
        Call Me.ParentTreeView.Invalidate()
      End If
    End If
  End Sub
#End Region

#Region "TextEditing"
  Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoMenuCaller.InitialiseUserFunctionCall
    ' Delegates to the session's shared bracket, which ExecuteFunctionCall and the editors use
    ' around value changes.
    Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
  End Function

  Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements IVeltaNoMenuCaller.CloseUserFunctionCall
    VeltaNoSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)
  End Sub

  Public Function CanPasteOn(ByVal GridItemToPasteOn As IVeltaNoUIItem) As Boolean Implements IVeltaNoTreeViewItem.CanPasteOn
    ' Only grid cells are paste targets, and compatibility is decided from the two cells' holders.
    Dim TargetVeltaNoGridCell As VeltaNoGridCell = TryCast(GridItemToPasteOn, VeltaNoGridCell)

    If TargetVeltaNoGridCell Is Nothing Then
      Return False
    End If

    Return VeltaNoSetting.AreValuesCompatible(Me.SourceVeltaNoValueHolder, TargetVeltaNoGridCell.SourceVeltaNoValueHolder)
  End Function

  Public Function SetAlternativeSelectedItem() As VeltaNoInterfaces.IVeltaNoUIItem Implements VeltaNoInterfaces.IVeltaNoTreeViewItem.SetAlternativeSelectedItem
    ' Returns the row that owns this cell's query.
    Return Me.ParentRow.ParentQuery.ParentRow
  End Function

  Public Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics, ByVal MousePosition As System.Drawing.Point) Implements VeltaNoInterfaces.IVeltaNoTreeViewItem.DrawIndirectSelection
  End Sub

  Public Sub DrawMouseOver(ByVal ControlGraphics As Graphics) Implements IVeltaNoTreeViewItem.DrawMouseOver
    Me.Draw(ControlGraphics, True, False)
  End Sub

  ''' <summary>
  ''' Uses the cell's order in its column. The first cell returns its own Top, and the last cell in
  ''' GetNextCellTop returns its own Bottom.
  ''' </summary>
  Public Function GetPreviousCellBottom() As Integer
    Dim CurrentMasterVeltaNoObjectCell As Integer = Me.Column.Cells.IndexOf(Me)

    Select Case CurrentMasterVeltaNoObjectCell
      Case 0
        Return Me.Top
      Case Else
        Return Me.Column.Cells(CurrentMasterVeltaNoObjectCell - 1).Bottom
    End Select
  End Function

  Public Function GetNextCellTop() As Integer
    Dim CurrentMasterVeltaNoObjectCell As Integer = Me.Column.Cells.IndexOf(Me)

    Select Case CurrentMasterVeltaNoObjectCell
      Case Me.Column.Cells.Count - 1
        Return Me.Bottom
      Case Else
        Return Me.Column.Cells(CurrentMasterVeltaNoObjectCell + 1).Top
    End Select
  End Function
#End Region

#Region "Export"
  ''' <summary>
  ''' Returns Nothing for a missing holder. Otherwise the column comes from the holder's name and
  ''' the cell starts in non-raw mode.
  ''' </summary>
  Public Shared Function CreateGridCell(ByVal ParentRow As VeltaNoGridRow, ByVal ValueHolder As IVeltaNoValueHolder) As VeltaNoGridCell
    If ValueHolder Is Nothing Then
      Return Nothing
    End If

    Select Case ValueHolder.ValueType
      Case ElviNo.VeltaNoSetting.Types.LibraryObject
        ' LibraryObject values get the VeltaNoLibraryObjectGridCell subclass; every other type
        ' gets the base cell.
        Return New VeltaNoLibraryObjectGridCell(ParentRow, ValueHolder, "", False)
      Case Else
        Return New VeltaNoGridCell(ParentRow, ValueHolder, "", False)
    End Select
  End Function

  ''' <summary>
  ''' Typing a printable character on an editable cell opens the shared editor with that character
  ''' and the caret after it. This happens only for raw cells or holders that accept typed values,
  ''' and only when the editor is not already visible. Control characters and holder-less cells are
  ''' ignored.
  ''' </summary>
  Public Sub GetPressedKey(ByVal KeyChar As Char)
    If Me.ReadOnly Then
      Exit Sub
    End If

    If Char.IsControl(KeyChar) Then
      Exit Sub
    End If

    If Me.SourceVeltaNoValueHolder Is Nothing Then

      Exit Sub
    End If

    If (Me.RawValue) Or (Me.SourceVeltaNoValueHolder.ValueCanBeTypedIn) Then
      If (Not Me.ParentTreeView.TextValueEditor.Visible) AndAlso (Not Me.ParentTreeView.TextValueEditor.Visible) Then
        Call Me.ShowTextValueEditor(False)
        Me.ParentTreeView.TextValueEditor.TextBox.Text = KeyChar
        Me.ParentTreeView.TextValueEditor.TextBox.SelectionStart = 1
      End If
    End If
  End Sub
#End Region

#Region "Events"
  ''' <summary>
  ''' Events arriving after Remove find no row and are ignored. A change counts when it concerns
  ''' this row's object, or for any change when the cell is a query cell.
  ''' </summary>
  Private Sub _SourceVeltaNoValueHolder_ValueHolderChanged(ByVal ParentObject As VeltaNoObject) Handles _SourceVeltaNoValueHolder.ValueHolderChanged
    If Me.ParentRow Is Nothing Then

      Exit Sub
    End If

    If (ParentObject Is Me.ParentRow.SourceVeltaNoObject) OrElse (Me.IsQueryCell) Then

      If Me.SourceVeltaNoValueHolder Is Nothing Then

        Exit Sub
      End If

      Dim RefreshedObject As VeltaNoObject = Nothing

      If Not Me.SourceVeltaNoObject Is Nothing Then
        RefreshedObject = Me.SourceVeltaNoObject.RefreshObject()
      End If

      ' A non-query cell whose object no longer exists is removed, and the whole display is
      ' rebuilt.
      If (Me.IsQueryCell = False) AndAlso (RefreshedObject Is Nothing) Then
        Dim ParentTreeView As VeltaNoTreeView = Me.ParentTreeView()

        If Not ParentTreeView Is Nothing Then
          Me.Remove()
          ParentTreeView.ResetDisplay(False)
        End If
      Else
        ' The holder is replaced by the fetched object. For a query cell without a source object
        ' this sets it to Nothing, which drops the subscription until Value runs the query again.
        Me._SourceVeltaNoValueHolder = DirectCast(RefreshedObject, IVeltaNoValueHolder)

        Dim NewDisplayedValue As String = ""

        ' Query cells drop their results and read Value, which runs the query again. Other cells
        ' format the processed stored value for display.
        Select Case True
          Case Me.IsQueryCell
            Call Me.RemoveQueryResults(Nothing)
            NewDisplayedValue = Me.Value
          Case Else
            NewDisplayedValue = VeltaNoSetting.GetDisplayedValue(Me.SourceVeltaNoValueHolder.GetValue(Me.ParentRow.SourceVeltaNoObject, True), Me.SourceVeltaNoValueHolder.ValueType, Nothing, True)
        End Select


        If Me.PreviousDisplayedValue <> NewDisplayedValue Then
          Me.PreviousDisplayedValue = NewDisplayedValue

          ' Text that needs more room rebuilds the whole display. Otherwise only this cell's
          ' caches are reset and the tree view repaints.
          If Me.ResizeCellIfNeeded() Then
            Me.ParentTreeView.ResetDisplay(False)
          Else
            Me.ResetPositions()
            Me.ParentTreeView.Invalidate()
          End If
        End If

      End If
    End If
  End Sub
#End Region

#Region "IVeltaNoQueryResultCarrier"


  ''' <summary>
  ''' Every earlier result except the new one is removed. The list is then cleared and holds only
  ''' the new result, which gets this cell as its carrier.
  ''' </summary>
  Public Sub SetQueryResults(ByVal QueryResult As VeltaNoQueryResult) Implements IVeltaNoQueryResultCarrier.SetQueryResults
    Me.RemoveQueryResults(QueryResult)
    Me.QueryResults.Add(QueryResult)
    QueryResult.ParentQueryResultsCarrier = Me
  End Sub

  Public Sub SetQueryResults(ByVal QueryResults As List(Of VeltaNoQueryResult)) Implements IVeltaNoQueryResultCarrier.SetQueryResults
    ' Every earlier result is removed before the given results are adopted and pointed back at
    ' this cell.
    Call Me.RemoveQueryResults(Nothing)

    For Each OneQueryResult In QueryResults
      Me.QueryResults.Add(OneQueryResult)
      OneQueryResult.ParentQueryResultsCarrier = Me
    Next
  End Sub

  ''' <summary>
  ''' The result passed in is kept alive while the others are removed, then the list is emptied in
  ''' either case.
  ''' </summary>
  Public Sub RemoveQueryResults(Optional ByVal NewQueryResult As VeltaNoQueryResult = Nothing) Implements IVeltaNoQueryResultCarrier.RemoveQueryResults
    For Each OneQueryResult In Me.QueryResults()
      If OneQueryResult Is NewQueryResult Then
        Continue For
      End If
      OneQueryResult.Remove()
    Next

    Me.QueryResults.Clear()
  End Sub

  ''' <summary>
  ''' A requeried result raises ObjectValueChanged on the row's object with Nothing. Cells without a
  ''' row ignore it.
  ''' </summary>
  Public Sub QueryResultRequeried(ByVal NewQueryResult As VeltaNoQueryResult) Implements IVeltaNoQueryResultCarrier.QueryResultRequeried
    If Not Me.ParentRow Is Nothing Then
      Call Me.ParentRow.SourceVeltaNoObject.RaiseEvent_ObjectValueChanged(Nothing)
    End If
  End Sub

#End Region
End Class
