' Handles a grid row's selection tests, its removal and refresh, and how it is drawn when selected
' indirectly. Most of the tests read the parent UI's selected items through GetView and check the
' type or class of each item's source object, returning False or Nothing when the selection does
' not fit. Removal and refresh work downward: cells first, then executed queries (which hold the
' sub-rows), then the row header. The row then detaches from its parent query. The row's state
' lives in _SourceVeltaNoObject, whose WithEvents handlers react to changes in the object, and in
' _ParentQuery, which most members dereference without checking, so they expect the row to still
' be attached. GetUIStateForGridRow writes a semicolon-separated string, and SetQueriesAtItemLoad
' reads that string back to rebuild the row's queries.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoGridRow
    Implements IVeltaNoGridRowItem
    Implements IVeltaNoMenuCaller

#Region " Private variables "

    ''' <summary>
    ''' Row's top position, stored by SetTopValue along with the _TopCalculated flag that marks it
    ''' as valid.
    ''' </summary>
    Private _CalculatedTop As Integer

    ''' <summary>
    ''' Executed query whose Rows collection holds this row. Remove sets it to Nothing, and many
    ''' members use ParentQuery with no check, so they must not run on a removed row.
    ''' </summary>
    Private _ParentQuery As VeltaNoGridRowExecutedQuery
    ''' <summary>
    ''' Header drawn for this row. Remove disposes of it only when one exists.
    ''' </summary>
    Private _RowHeader As VeltaNoGridRowHeader

    ''' <summary>
    ''' Set when Remove starts and never cleared. It stops Remove from running twice, and
    ''' SetAlternativeSelectedItem uses it to skip rows that are being torn down.
    ''' </summary>
    Private _BeingRemoved As Boolean

#End Region

#Region " Currently selected revision "

    ''' <summary>
    ''' Finds the revision-related object for a single selection. Zero or several selected items
    ''' give Nothing, as does a source that is not a work object or whose configuration tools have
    ''' no root-object parent.
    ''' </summary>
    Private Function GetSelectedPertinentRevisionItem() As VeltaNoObject
        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then
            Return Nothing
        Else
            Dim SelectedObject As VeltaNoWorkObject = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject,  _
                                                             VeltaNoWorkObject)
            If SelectedObject Is Nothing Then
                Return Nothing
            Else
                ' OrElse matters here: Parent is read only after ConfigurationTools has been shown
                ' to be non-Nothing.
                If SelectedObject.ConfigurationTools(Nothing, False) Is Nothing OrElse SelectedObject.ConfigurationTools(Nothing, False).Parent(False).IsRootObject = False Then
                    Return Nothing
                Else
                    Dim FoundObject As VeltaNoRevision = TryCast(SelectedObject, VeltaNoRevision)
                    Dim FoundRev As VeltaNoRevision = TryCast(SelectedObject, VeltaNoRevision)
                    ' Select Case True takes the first case that is true. A root object with child
                    ' configuration tools is returned as it is, before the revision cast is tried.
                    Select Case True
                        Case SelectedObject.IsRootObject AndAlso Not SelectedObject.ChildConfigurationTools Is Nothing
                            Return SelectedObject
                        Case Not FoundRev Is Nothing
                            Return FoundRev
                        Case Not FoundObject Is Nothing
                            Return FoundObject
                        Case Else
                            Return Nothing
                    End Select
                End If
            End If
        End If

    End Function

#End Region

#Region " PopupMenu "

    '*** Location PopupMenu ***!
    Private Function AreSelectedItemsLocations() As Boolean
        ' The view or its UI may be missing, for example while the row is being built or removed,
        ' and then no location menu applies.
        If GetView Is Nothing OrElse GetView.ParentVeltaNoUI Is Nothing Then Return False
        ' Every selected item must be a grid row whose source is a location, and one failure
        ' returns False. An empty selection never enters the loop, so it returns True.
        For Each VeltaNoUIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedRow As VeltaNoGridRow = TryCast(VeltaNoUIItem, VeltaNoGridRow)
            If SelectedRow Is Nothing Then Return False
            Dim SelectedLocation As VeltaNoLocation = TryCast(SelectedRow.SourceVeltaNoObject, VeltaNoLocation)
            If SelectedLocation Is Nothing Then Return False
        Next
        Return True
    End Function

    '*** System Folder PopupMenu ***!
    Private Function IsSystemFolder() As Boolean
        ' A folder counts as a system folder only when it has a ParentSystem. Sources that are not
        ' folders give False.
        Dim sourcefolder As VeltaNoFolder = TryCast(SourceVeltaNoObject, VeltaNoFolder)
        If sourcefolder IsNot Nothing AndAlso sourcefolder.ParentSystem IsNot Nothing Then Return True

        Return False

    End Function

    '*** 'Execute' query PopupMenu ***!
    Private Function IsExecuteQueryClassCatalogueQuery() As Boolean
        ' Reads the whole tree view's root row, not this row. The test passes only when the root
        ' has exactly one executed query and that query's name equals "Catalogue" exactly, with
        ' case counted.
        Dim RootRow As VeltaNoGridRow = ParentQuery.ParentTreeView.RootRow
        If RootRow.ExecutedQueries.Count <> 1 Then Return False

        If RootRow.ExecutedQueries(0).SourceQuery.Name = "Catalogue" Then Return True
        Return False

    End Function

    '*** Is shown from catalogue ***!
    Private Function IsShownFromCatalogue() As Boolean

        ' True when this row sits under a row whose source is a class and its own parent query is
        ' named "Catalogue". Any exception along the chain is turned into False.
        Try
            Dim ScFromCatalogue As VeltaNoClass = Nothing

            If ParentQuery IsNot Nothing AndAlso ParentQuery.ParentRow IsNot Nothing AndAlso Not ParentQuery.ParentRow.SourceVeltaNoObject Is Nothing Then
                ScFromCatalogue = TryCast(ParentQuery.ParentRow.SourceVeltaNoObject, VeltaNoClass)

                If ScFromCatalogue IsNot Nothing AndAlso ParentQuery.SourceQuery.Name = "Catalogue" Then
                    Return True
                End If
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    '*** Is the selected object a Terminal Strip Element? ***' 
    Private Function IsSelectedObjectTerminalStripElement() As Boolean

        ' Same pattern as the following selection tests: cast the view, require exactly one
        ' selected item, then inspect that item's source object.
        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return False
        If SelectedView.ParentVeltaNoUI Is Nothing Then Return False
        If SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedObject As VeltaNoWorkObject = TryCast(SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject,  _
                                                         VeltaNoWorkObject)
        If SelectedObject Is Nothing Then Return False
        ' Decided by the class hierarchy, not by the object's .NET type: the work object's class
        ' must derive from the class named "Terminal strip element".
        If Not SelectedObject.Class.IsSubClassOf("Terminal strip element", True) Then Return False

        Return True

    End Function

    '*** Is the selected object a Project or a System? ***!
    Private Function IsSelectedObjectProjectOrSystem() As Boolean

        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return False
        If SelectedView.ParentVeltaNoUI Is Nothing Then Return False
        If SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedObject As VeltaNoWorkObject = TryCast(SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject,  _
                                                         VeltaNoWorkObject)
        If SelectedObject Is Nothing Then Return False
        ' Passes when the class derives from either "Project" or "System". It returns False only
        ' when both tests fail.
        If Not SelectedObject.Class.IsSubClassOf("Project", True) AndAlso Not SelectedObject.Class.IsSubClassOf("System", True) Then Return False

        Return True

    End Function

    '*** Get the selected PLC ***!
    Private Function GetSelectedPLC() As VeltaNoPLC
        ' Returns the single selected item's source when it is a PLC. Any other selection count or
        ' source type gives Nothing.
        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return Nothing
        If SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedPLC As VeltaNoPLC = TryCast(SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject,  _
                                               VeltaNoPLC)
        If Not SelectedPLC Is Nothing Then
            Return SelectedPLC
        Else
            Return Nothing
        End If
    End Function

    Private Function GetSelectedRevision() As VeltaNoRevision
        ' Same as GetSelectedPLC, but the sole selected source must be a revision.
        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return Nothing
        If SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedRevision As VeltaNoRevision = TryCast(SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject,  _
                                               VeltaNoRevision)
        If Not SelectedRevision Is Nothing Then
            Return SelectedRevision
        Else
            Return Nothing
        End If
    End Function

    '*** To know if the selected object is a revision ***!
    Private Function IsSelectedObjectRevision() As Boolean
        ' Boolean form of GetSelectedRevision, so it also needs exactly one selected item.
        If Not GetSelectedRevision() Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    '*** To know if the selected object is a PLC ***!
    Private Function IsSelectedObjectPLC() As Boolean
        ' Boolean form of GetSelectedPLC, with the same single-selection rule.
        If Not GetSelectedPLC() Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    '*** Get the selected PLC Module ***!
    Private Function GetSelectedPLCModule() As VeltaNoPLCModule

        ' Same single-selection pattern as GetSelectedPLC, testing for a PLC module.
        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return Nothing
        If SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedPLCModule As VeltaNoPLCModule = TryCast(SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject,  _
                                                           VeltaNoPLCModule)
        If Not SelectedPLCModule Is Nothing Then
            Return SelectedPLCModule
        Else
            Return Nothing
        End If
    End Function

    '*** To know if the selected object is a PLC module ***!
    Private Function IsSelectedObjectPLCModule() As Boolean
        ' Boolean form of GetSelectedPLCModule.
        If Not GetSelectedPLCModule() Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    '*** Wire PopupMenu ***!
    Private Function AreSelectedObjectsWires() As Boolean
        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return False
        If SelectedView.ParentVeltaNoUI Is Nothing Then Return False
        ' Every selected source must be a wire, and the first one that is not returns False. With
        ' nothing selected the loop is skipped and the result is True.
        For Each SelectedObject As IVeltaNoUIItem In SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedWire As VeltaNoWire = TryCast(SelectedObject.SourceVeltaNoObject, VeltaNoWire)
            If SelectedWire Is Nothing Then Return False
        Next

        Return True
    End Function

    '*** To know if the 2 selected objects are linked ***!
    Private Function AreSelectedObjectsLinked() As Boolean
        Dim SelectedView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If SelectedView Is Nothing Then Return False
        If SelectedView.ParentVeltaNoUI Is Nothing Then Return False
        ' Exactly two selected items are needed. One or three selected give False before any link
        ' lookup.
        If SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 2 Then Return False

        Dim FirstSelectedObject As VeltaNoObject = SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Item(0).SourceVeltaNoObject
        Dim SecondSelectedObject As VeltaNoObject = SelectedView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Item(1).SourceVeltaNoObject

        ' Links are fetched only from the first selected object, in both directions, and the
        ' second object is then looked up in that list.
        Dim LinkedObjects As List(Of VeltaNoObject) = FirstSelectedObject.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.Both, "")

        If LinkedObjects.Contains(SecondSelectedObject) Then Return True

        Return False

    End Function

#End Region

#Region " Does SourceObject has catalogue "

    '*** Does the SourceObject has a Catalogue item ID property ***!
    Private Function DoesSourceObjectHasCatalogue(ByVal SourceObject As VeltaNoObject) As Boolean
        ' The session itself always counts as having a catalogue, before any work-object checks.
        If SourceObject Is Session Then Return True

        Dim SourceWorkObject As VeltaNoWorkObject = TryCast(SourceObject, VeltaNoWorkObject)
        If SourceWorkObject Is Nothing Then Return False

        ' Both conditions are needed: the class must allow selection from the catalogue, and the
        ' object must have a catalogue ID property.
        If SourceWorkObject.Class.AllowSelectFromCatalogue = False Then Return False
        If SourceWorkObject.CatalogueIDProperty Is Nothing Then Return False

        Return True

    End Function

#End Region

#Region " Can source object be located "

    '*** Can the SourceObject be located ***!
    Private Function CanSourceObjectBeLocated(ByVal SourceObject As VeltaNoObject) As Boolean
        ' Only work objects can be located, and only when their class sets CanBeLocated.
        Dim SourceWorkObject As VeltaNoWorkObject = TryCast(SourceObject, VeltaNoWorkObject)
        If SourceWorkObject Is Nothing Then Return False

        If SourceWorkObject.Class.CanBeLocated = False Then Return False

        Return True

    End Function

#End Region

#Region " Remove "

    Public Sub Remove()
        ' Guards against re-entry. Removing cells, queries or the header can lead back into this
        ' row's Remove, and the flag makes those nested calls return at once.
        If _BeingRemoved Then Exit Sub
        _BeingRemoved = True

        ' The row is deselected first, so the selection never points at a row whose cells and
        ' parent are already gone.
        Selected = False

        ' Going from the last index down keeps the remaining indices valid if each cell's Remove
        ' takes it out of Cells.
        For Icpt As Integer = Cells.Count - 1 To 0 Step -1
            Cells(Icpt).Remove()
        Next

        ' Executed queries own the sub-rows, so clearing them tears down the whole subtree below
        ' this row.
        ClearQueries()

        If Not _RowHeader Is Nothing Then
            _RowHeader.Remove()
        End If

        ' The row leaves its parent's collection while _ParentQuery is still set. Clearing
        ' _SourceVeltaNoObject afterwards also detaches the WithEvents handlers below, so a removed
        ' row gets no more object events.
        ParentQuery.Rows.Remove(Me)
        _ParentQuery = Nothing
        _SourceVeltaNoObject = Nothing

    End Sub

    ''' <summary>
    ''' Clears all executed queries under the row
    ''' </summary>
    Public Sub ClearQueries()
        ' Walks backwards for the same index-safety reason as the cell loop in Remove. Used by
        ' Remove and by SetQueriesAtItemLoad before it rebuilds the queries.
        For Icpt As Integer = ExecutedQueries.Count - 1 To 0 Step -1
            ExecutedQueries(Icpt).Remove()
        Next
    End Sub

    ''' <summary>
    ''' Clears the executed queries for the current row alone
    ''' </summary>
    Private Sub RemoveQueriesForCurrentRow()
        Dim VeltaNoView As VeltaNoView = GetView
        ' Same removal as ClearQueries, but it then refreshes the whole parent UI and its ribbon,
        ' so it suits a user action rather than internal teardown.
        For Icpt As Integer = ExecutedQueries.Count - 1 To 0 Step -1
            ExecutedQueries(Icpt).Remove()
        Next
        GetView.ParentVeltaNoUI.Refresh()
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub

#End Region

#Region " Refreshes "

    Public Sub RefreshSourceObject() Implements IVeltaNoGridRowItem.RefreshSourceObject

        ' Unlike Refresh, this replaces the source with whatever RefreshObject returns and never
        ' removes the row, even if the result is Nothing.
        If _SourceVeltaNoObject Is Nothing Then Exit Sub
        _SourceVeltaNoObject = _SourceVeltaNoObject.RefreshObject()

    End Sub

    Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements IVeltaNoGridRowItem.Refresh, IVeltaNoUIItem.Refresh

        Try

            ' Refresh is throttled. It is skipped while the session suspends refreshes, and when
            ' no function call has happened since this row's last refresh. Example: a last call at
            ' t=3 and a last refresh at t=5 gives 3 < 5, so it is skipped. A call at t=6 lets it
            ' run.
            If Session.SuspendRefresh Then Exit Sub

            If VeltaNoSession.LastFunctionCallTime < LastRefreshTime Then Exit Sub

            ' The time is stamped before the work. Refreshes that this pass triggers again are
            ' then skipped unless a new function call starts in the meantime.
            LastRefreshTime = Now()

            Dim ObjectRefreshed As VeltaNoObject = SourceVeltaNoObject.RefreshObject()
            If ObjectRefreshed Is Nothing Then
                'The SourceObject does not exist anymore so we remove the row...
                Remove()
                Exit Sub
            Else
                ' Assigning the refreshed object rebinds the WithEvents handlers to the current
                ' instance.
                _SourceVeltaNoObject = ObjectRefreshed
            End If

            'Refresh rowheader
            RowHeader.Refresh(False)

            ' A view inside a tab that is not active counts as hidden. A view with no tab counts
            ' as shown. The header is always refreshed, but sub-queries, cells and repaint only
            ' happen when the view is shown.
            Dim Displayed As Boolean = True
            Dim ParentVeltaNoView As VeltaNoView = TryCast(GetView, VeltaNoView)

            If Not ParentVeltaNoView Is Nothing AndAlso Not ParentVeltaNoView.ParentViewTab Is Nothing AndAlso Not ParentVeltaNoView.ParentViewTab.IsActiveTab Then
                Displayed = False
            End If

            If Displayed Then
                ' Sub-rows are refreshed only for tree-node rows, or when the parent query has a
                ' secondary query.
                If ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode OrElse Not ParentQuery.SecondaryQuery Is Nothing Then
                    'we refresh the subrows
                    For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
                        ExecutedQuery.Refresh(False)
                    Next
                End If

                'Refresh cells
                'In reverse order in case all cells are destroyed (for option for instance)
                For Icpt As Integer = Cells.Count - 1 To 0 Step -1
                    Dim VeltaNoGridCell As VeltaNoGridCell = Cells(Icpt)
                    VeltaNoGridCell.Refresh(False)
                Next

                'Redraw the treeview if we are currently looking at it...
                If Redraw Then
                    ParentQuery.ParentTreeView.Invalidate()
                End If
            End If


        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region " Initialise / Close user function "

    Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoGridRowItem.InitialiseUserFunctionCall, IVeltaNoMenuCaller.InitialiseUserFunctionCall

        ' Both members forward to the shared VeltaNoSession methods, so every row and menu caller
        ' shares the same function-call bookkeeping.
        Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)

    End Function

    Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements IVeltaNoGridRowItem.CloseUserFunctionCall, IVeltaNoMenuCaller.CloseUserFunctionCall

        VeltaNoSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)

    End Sub

#End Region

#Region " Can paste? "

    Public Function CanPasteOn(ByVal GridItemToPasteOn As IVeltaNoUIItem) As Boolean Implements IVeltaNoGridRowItem.CanPasteOn
        ' Always allows the paste. The restrictions are applied later, in Paste.
        Return True
    End Function

#End Region

#Region " Ask for alternative selected grid item "

    ''' <summary>
    ''' Sets the alternative selected item in case the current one is going to be removed
    ''' </summary>
    Public Function SetAlternativeSelectedItem() As IVeltaNoUIItem

        ' Picks the item to select when this row is about to go. It tries the next sibling, then
        ' the parent row, then the root row. Example: the row at Index 2 of 5 has 2 < 4 and gets
        ' Rows(3). The row at Index 4 falls through to its parent row.
        Dim SelectedRow As VeltaNoGridRow

        Select Case True
            Case Index < ParentQuery.Rows.Count - 1
                'There are items left
                SelectedRow = ParentQuery.Rows(Index + 1)
            ' Only rows other than the root can fall back to their parent row. The root row moves
            ' on to the next case.
            Case Me IsNot ParentQuery.ParentTreeView.RootRow
                SelectedRow = ParentQuery.ParentRow
            Case Not ParentQuery.ParentTreeView.RootRow.BeingRemoved
                SelectedRow = ParentQuery.ParentTreeView.RootRow
            Case Else
                Return Nothing
        End Select

        ' If the candidate is being removed as well, the search repeats from that candidate,
        ' moving further down its siblings or up its parents.
        If SelectedRow.BeingRemoved Then
            SelectedRow = SelectedRow.SetAlternativeSelectedItem  'Try the next row up or down
        End If

        Return SelectedRow

    End Function

    Public Function GetRowBySourceObject(ByVal SourceObject As VeltaNoObject) As VeltaNoGridRow

        ' Searches only the sub-rows of expanded queries and returns the first match. The row
        ' itself is never compared, and a collapsed row returns Nothing.
        If Me.SubRowsExpanded Then
            For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
                Dim FoundRow As VeltaNoGridRow = ExecutedQuery.GetRowBySourceObject(SourceObject)
                If Not FoundRow Is Nothing Then Return FoundRow
            Next
        End If

        Return Nothing

    End Function

#End Region

#Region " Draw indirect selection "

    Public Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics, ByVal MousePosition As System.Drawing.Point) Implements IVeltaNoGridRowItem.DrawIndirectSelection, IVeltaNoUIItem.DrawIndirectSelection

        'Draw indirect selection if first row is selected indirectly (which means it is not the source object of the selection)
        If SelectedIndirect And Not SourceVeltaNoObject Is Session Then
            DrawContour(ControlGraphics)
        End If

        'Draw indirect selection if row is equivalent to selected option/revision
        If Not TypeOf SourceVeltaNoObject Is VeltaNoRevision AndAlso TryCast(SourceVeltaNoObject, VeltaNoOption) Is Nothing Then
            For Each VeltaNoObjectHolder As KeyValuePair(Of VeltaNoObject, VeltaNoDictionary) In  _
                ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.ObjectsPerOptionOrRevision

                Dim ParentObject As VeltaNoObject = VeltaNoObjectHolder.Key
                Dim VeltaNoObjects As VeltaNoDictionary = VeltaNoObjectHolder.Value
                ' One brush per option or revision. It is disposed after all that option's objects
                ' have been checked.
                Dim TempBrush As New SolidBrush(ParentObject.HighlightedColor)

                For Each FoundObject As VeltaNoObject In VeltaNoObjects.List

                    'First we check if the row source object is the object for current option/revision
                    If SourceVeltaNoObject Is FoundObject Then
                        'Fill rounded rectangle
                        ControlGraphics.SmoothingMode = SmoothingMode.AntiAlias
                        ' The border path is in unscrolled coordinates and is shifted up by the
                        ' scroll offset. Example: a row at y=300 with VerticalOffSet 120 is filled
                        ' at y=180.
                        Dim RoundedRectangle As GraphicsPath = GetRowBorderPath()
                        Using TransMat As New Drawing2D.Matrix
                            TransMat.Translate(0, -ParentQuery.ParentTreeView.VerticalOffSet)
                            RoundedRectangle.Transform(TransMat)
                        End Using
                        ControlGraphics.FillPath(TempBrush, RoundedRectangle)
                        RoundedRectangle.Dispose()
                    End If

                Next

                TempBrush.Dispose()
            Next

        End If

        ' Recurses into expanded sub-queries, so indirect selection is drawn down the visible
        ' subtree.
        If SubRowsExpanded Then
            For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
                ExecutedQuery.DrawIndirectSelection(ControlGraphics, MousePosition)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws the row's border path, shifted by the vertical scroll offset, as an outline with the
    ''' tree view's indirect-selection pen.
    ''' </summary>
    Private Sub DrawContour(ByVal ControlGraphics As Graphics, Optional ByVal Width As Integer = -1, Optional ByVal PenColor As Color = Nothing)

        ControlGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim RoundedRectangle As GraphicsPath = GetRowBorderPath()
        Using TransMat As New Drawing2D.Matrix
            TransMat.Translate(0, -ParentQuery.ParentTreeView.VerticalOffSet)
            RoundedRectangle.Transform(TransMat)
        End Using
        Dim ObjectPen As Pen = Nothing
        Select Case True
            Case Width > 0 And Not PenColor.IsEmpty
                ObjectPen = New Pen(PenColor, Width)
            Case Else
                ObjectPen = ParentQuery.ParentTreeView.RowIndirectSelectionBorderPen.Clone
        End Select
        ControlGraphics.DrawPath(ParentQuery.ParentTreeView.RowIndirectSelectionBorderPen, RoundedRectangle)

        RoundedRectangle.Dispose()
        ObjectPen.Dispose()

    End Sub

#End Region

#Region " Draw mouse over "

    Public Sub DrawMouseOver(ByVal ControlGraphics As Graphics) Implements IVeltaNoGridRowItem.DrawMouseOver, IVeltaNoUIItem.DrawMouseOver


    End Sub

#End Region

#Region " Get cell from valueholder name "

    Public Function GetCellFromValueHolderName(ByVal PropertyName As String) As VeltaNoGridCell
        ' The match ignores case and surrounding spaces, so " length" finds a cell named "LENGTH".
        ' Cells with no value holder are skipped, and the first match wins.
        For Each Cell As VeltaNoGridCell In Cells
            If Not Cell.SourceVeltaNoValueHolder Is Nothing AndAlso  _
                Cell.SourceVeltaNoValueHolder.Name.Trim.ToUpper = PropertyName.Trim.ToUpper Then Return Cell
        Next
        Return Nothing
    End Function

#End Region

#Region " Expand tree and generate queries "

    Public Sub ExpandTree()
        ' Only rows shown as tree nodes expand. Each executed query's ExpandTree carries the
        ' expansion further down.
        If ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
            'Expands the current node and its executed queries
            Me.SubRowsExpanded = True
            For Each TreeNodeForm As VeltaNoGridRowExecutedQuery In ExecutedQueries
                TreeNodeForm.ExpandTree()
            Next
        End If

    End Sub

#End Region

#Region " Get UI state for grid row "

    Public Function GetUIStateForGridRow() As String Implements IVeltaNoGridRowItem.GetUIStateForGridRow

        ' Produces "objectPath;queryPath1;queryPath2…": the row's object path first, then one path
        ' per executed query. SetQueriesAtItemLoad reads this format back.
        Dim QueryString As String = SourceVeltaNoObject.HierarchicalPathByString
        For Each TreeNodeForm As VeltaNoGridRowExecutedQuery In ExecutedQueries
            QueryString &= ";" & TreeNodeForm.SourceQuery.HierarchicalPathByString
        Next

        Return QueryString

    End Function

    Public Function SetQueriesAtItemLoad(ByVal QuerieHPaths As String) As Boolean
        ' Existing queries are dropped first, so loading replaces the row's queries instead of
        ' adding to them.
        Me.ClearQueries()

        Dim IsActive As Boolean = False

        ' Element 0 is the row's own object path and is never read. The loop runs from the last
        ' element down to 1. For "Obj;Q1;Q2;IsActive" it visits IsActive, then Q2, then Q1,
        ' creating queries for Q2 and Q1 and setting the flag.
        Dim HPathArray As String() = QuerieHPaths.Split(";")
        For icpt As Integer = HPathArray.GetUpperBound(0) To 1 Step -1
            Dim HPath As String = HPathArray(icpt)
            Dim FoundQuery As VeltaNoExplorerQuery = SourceVeltaNoObject.Session.GetObjectByHierarchicalPath(HPath)
            If Not FoundQuery Is Nothing Then
                ' The variable is not read again. The new query is tied to this row through the Me
                ' argument to its constructor.
                Dim NewExecutedQuery As New VeltaNoGridRowExecutedQuery(Me, FoundQuery)
            Else
                ' An element that resolves to no object is taken as the active marker only if it
                ' reads exactly "IsActive". Any other element that does not resolve is ignored.
                If HPath = "IsActive" Then IsActive = True
            End If
        Next

        ' The row is expanded after loading, even when no query path resolved.
        SubRowsExpanded = True

        Return IsActive

    End Function

#End Region

#Region " Draw BridgeLinesForTerminalBridgeColumn "

    Public Sub DrawPotentialBridgelinesPassingOver(ByVal ControlGraphics As Graphics) Implements IVeltaNoGridRowItem.DrawPotentialBridgelinesPassingOver
        ' Draws bridge lines only when the parent query has an associated child column and that
        ' column's first included query has a terminal bridge column. Other included queries are
        ' not consulted.
        If Not ParentQuery.AssociatedChildColumn Is Nothing Then
            If ParentQuery.AssociatedChildColumn.IncludedQueries.Count > 0 AndAlso  _
                Not ParentQuery.AssociatedChildColumn.IncludedQueries(0).TerminalBridgeColumn Is Nothing Then
                ParentQuery.AssociatedChildColumn.IncludedQueries(0).TerminalBridgeColumn.DrawBridgeLinesForCells(ControlGraphics)
            End If
        End If
    End Sub

#End Region

#Region " Private assign junction to terminal strip - Mouse down "

    Private Sub AssignJunctionToTerminalStrip()

        ' Runs only for rows showing a terminal junction, and only when the session has an active
        ' UI to show the explorer in.
        Dim SelectedTerminalJunction As VeltaNoTerminalJunction = TryCast(SourceVeltaNoObject, VeltaNoTerminalJunction)
        If SelectedTerminalJunction Is Nothing Then Exit Sub

        If SelectedTerminalJunction.Session.ActiveUI Is Nothing Then Exit Sub
        Dim SelectedLocation As VeltaNoLocation = SelectedTerminalJunction.ParentLocation
        Dim TerminalStripQuery As VeltaNoExplorerQuery = SelectedLocation.Class.AllClassQueries(Nothing)("Terminal strips")

        'Send UI back to consumption view...
        Dim AllObjects As List(Of VeltaNoObject) = SelectedTerminalJunction.Session.ActiveUI.ShowExplorer(SelectedLocation, VeltaNoViewSetups.None,  _
                                                                                                         TreeViewSetups.NewTreeForm, "", TerminalStripQuery, True, "",  _
                                                                                                         False, False, False, False)
        ' The user can close the explorer without choosing anything, and then nothing is assigned.
        If AllObjects Is Nothing OrElse AllObjects.Count = 0 Then Exit Sub

        ' Only the first returned object is used. If it is not a terminal strip, the session shows
        ' a message and stops.
        Dim SelectedTerminalStrip As VeltaNoTerminalStrip = TryCast(AllObjects(0), VeltaNoTerminalStrip)
        If SelectedTerminalStrip Is Nothing Then
            SelectedTerminalJunction.Session.ShowMessage(SelectedTerminalJunction.Session.Messages.GetMessage("VeltaNoGridRow_AssignJunctionToTerminalStrip"))
            Exit Sub
        End If

        ' Assigns every selected terminal junction on the form, not just this row's junction.
        ' Selected items of other types are skipped.
        For Each VeltaNoUIItem As IVeltaNoUIItem In ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim TerminalJunction As VeltaNoTerminalJunction = TryCast(VeltaNoUIItem.SourceVeltaNoObject,  _
                                                                     VeltaNoTerminalJunction)
            If Not TerminalJunction Is Nothing Then
                TerminalJunction.AssignToTerminalStrip(SelectedTerminalStrip)
            End If

        Next

    End Sub

#End Region

#Region " IMenu caller Cut / Copy / Paste "

    Public Sub Cut()
        ' Cut and Copy pass straight to the source object and do nothing when the row has none.
        If Not SourceVeltaNoObject Is Nothing Then
            SourceVeltaNoObject.Cut(False, False, True)
        End If
    End Sub

    Public Sub Copy()
        If Not SourceVeltaNoObject Is Nothing Then
            SourceVeltaNoObject.Copy(False, False)
        End If
    End Sub

    Public Sub Paste()
        ' Objects whose root belongs to a package are read-only, so the paste is refused with a
        ' warning.
        If Not SourceVeltaNoObject Is Nothing AndAlso SourceVeltaNoObject.RootObject.Environment(True).IsPackage Then
            Session.ShowMessage(SourceVeltaNoObject.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Only the AffectedOnlyDuetoChildobjects lock status blocks the paste here. Other statuses
        ' reach the source object's Paste.
        If Not SourceVeltaNoObject Is Nothing AndAlso SourceVeltaNoObject.IsObjectRevisionLocked(Nothing, False) = VeltaNoBaseObject.RevisionLockStatuses.AffectedOnlyDuetoChildobjects Then
            Session.ShowMessage(SourceVeltaNoObject.DisplayedLabel(False) & " is revision locked.  Can't paste object.", _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If Not SourceVeltaNoObject Is Nothing Then
            SourceVeltaNoObject.Paste(False, False, True, Nothing)
        End If

    End Sub

#End Region

#Region " Get all cells "

    Public Function GetAllCells(Optional ByVal ExitingCells As List(Of VeltaNoGridCell) = Nothing) As List(Of VeltaNoGridCell)
        ' On the first call a new list is seeded with this row's cells. On nested calls the same
        ' list is extended in place and returned, giving a depth-first collection of the whole
        ' subtree.
        If ExitingCells Is Nothing Then
            ExitingCells = New List(Of VeltaNoGridCell)(Cells)
        Else
            ExitingCells.AddRange(Cells)
        End If

        For Each SubRow As VeltaNoGridRowExecutedQuery In ExecutedQueries
            ExitingCells = SubRow.GetAllCells(ExitingCells)
        Next

        Return ExitingCells
    End Function

#End Region

#Region " Does row's VeltaNoWorkObject use modified class "

    Public Sub UpdateCellsAccordingToClass(ByVal ModifiedClass As VeltaNoClass) Implements IVeltaNoGridRowItem.UpdateCellsAccordingToClass

        ' Compares by reference, so only rows whose class is exactly ModifiedClass rebuild their
        ' cells. Subclasses are not matched.
        If Me.SourceVeltaNoWorkObject Is Nothing Then Exit Sub
        If Not SourceVeltaNoWorkObject.Class Is ModifiedClass Then Exit Sub

        'Remove the cells and re create them!
        For icpt As Integer = Cells.Count - 1 To 0 Step -1
            Dim Cell As VeltaNoGridCell = Cells(icpt)
            Cell.Remove()
        Next

        Me.AddCells()

    End Sub

#End Region

#Region " Set top value "

    Public Sub SetTopValue(ByVal TopValue As Integer)
        ' Stores a top position worked out elsewhere and marks it valid through _TopCalculated.
        _CalculatedTop = TopValue
        _TopCalculated = True
    End Sub

#End Region

#Region " Add QueryForm "

    ''' <summary>
    ''' No As clause is given, so the result is typed Object. The new query clears its tree view's
    ''' BeingUpdatedBy, is marked as displayed, and the row is expanded so the query can be seen.
    ''' </summary>
    Public Function AddExecutedQuery(ByVal SourceQuery As VeltaNoExplorerQuery) Implements IVeltaNoGridRowItem.AddExecutedQuery

        Dim ExecutedQuery As New VeltaNoGridRowExecutedQuery(Me, SourceQuery)
        ExecutedQuery.ParentTreeView.BeingUpdatedBy = Nothing
        ExecutedQuery.HasBeenDisplayed = True

        If Not SubRowsExpanded Then SubRowsExpanded = True

        Return ExecutedQuery
    End Function

#End Region

#Region " Is row shown in the context of the given treeview query "

    Public Function IsShownInContextOf(ByVal TreeViewQueryName As String) As Boolean Implements IVeltaNoGridRowItem.IsShownInContextOf

        ' Detached rows, or rows whose parent query has no source query, are never in context.
        If ParentQuery Is Nothing Then Return False
        If ParentQuery.SourceQuery Is Nothing Then Return False

        ' Compared without regard to case or surrounding spaces, the same way as
        ' GetCellFromValueHolderName.
        If ParentQuery.SourceQuery.Name.Trim.ToUpper = TreeViewQueryName.Trim.ToUpper Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region " Events "

    Private Sub _SourceVeltaNoObject_ObjectChildAdded(ByVal SourceObject As VeltaNoObject) Handles _SourceVeltaNoObject.ObjectChildAdded

        ' Reacts only to added settings that are displayed, and only while the shared DoNotAddToUI
        ' flag is off.
        Dim ChildSetting As VeltaNoSetting = TryCast(SourceObject, VeltaNoSetting)
        If ChildSetting Is Nothing Then Exit Sub

        If Not ChildSetting.Displayed OrElse VeltaNoSetting.DoNotAddToUI Then Exit Sub

        Dim NewCell As New VeltaNoGridCell(Me, ChildSetting, "", False)
        'New Cell is created and put in the cells collection by itself
        ParentQuery.ParentTreeView.ResetDisplay(False)

    End Sub

    Private Sub _SourceVeltaNoObject_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, ByVal ValueHolder As IVeltaNoValueHolder) Handles _SourceVeltaNoObject.ObjectValueChanged
        Try
            If SourceVeltaNoObject Is Nothing Then Exit Sub
            ' Re-resolves the object. Assigning the field rebinds the WithEvents handlers, and a
            ' result of Nothing stops further events for this row.
            _SourceVeltaNoObject = SourceVeltaNoObject.RefreshObject
            If SourceVeltaNoObject Is Nothing Then Exit Sub
            ' Nothing is redrawn while the tree view is hidden or refreshes are suspended.
            If Not ParentQuery.ParentTreeView.Visible Then Exit Sub
            If Session.SuspendRefresh Then Exit Sub

            If Not RowHeader Is Nothing Then
                RowHeader.ResetRowHeaderWidth(Me.IsRootRow)

                ' Invalidation is skipped while a background threading process is running.
                If Not VeltaNoThreadingProcess.ThreadingInProcess Then
                    ParentQuery.ParentTreeView.Invalidate()
                End If

                Dim SelectedProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
                ' A valid "Assembly" property change resets the form's ribbon.
                If SelectedProperty IsNot Nothing AndAlso SelectedProperty.IsValid(False, False) AndAlso SelectedProperty.Name = "Assembly" Then
                    'Reset ribbon to get PLC ribbon size for instance...
                    ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.SetRibbon()
                End If
            End If

            If ParentQuery IsNot Nothing AndAlso ParentQuery.ParentTreeView IsNot Nothing Then
                'if parentform is shown we update the VIEWTABTAB
                Dim ParentSCForm As VeltaNoEditorForm = TryCast(VeltaNoControlDisplayTools.GetParentVeltaNoForm(ParentQuery.ParentTreeView), VeltaNoEditorForm)
                If Not ParentSCForm Is Nothing Then
                    ParentSCForm.MainEditorContainer.ViewTray.ViewTabTray.Refresh()
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
