Imports ElviNo
Partial Public Class VeltaNoGridRow
    Implements VeltaNoInterfaces.IVeltaNoGridRowItem

#Region "Private fields"


    ''' <summary>
    ''' This variable currently holds the VeltaNoObject, that is linked to the grid row in the TreeView.
    ''' It is also used to store the settings for a work object - and to store the used by information,
    ''' in case a form is displayed for that particular work object type. The reason it is doing so is
    ''' because these settings and used by information is the actual information stored in the setting
    ''' or used by property on the database or work object. This information, once calculated, should thus
    ''' be cashed in this way.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _SourceVeltaNoObject As ElviNo.VeltaNoObject

    'This is used to store the width/height calculated
    'so we do not recalculate it needlessly
    Private _WidthCalculated As Boolean
    Private _HeightCalculated As Boolean

    ''' <summary>
    ''' This variable records whether the top and left positions were calculated
    ''' </summary>
    ''' <remarks></remarks>

    Private _TopCalculated As Boolean
    Private _LeftCalculated As Boolean


    ''' <summary>
    ''' This variable determines whether the row back color was already set
    ''' </summary>
    ''' <remarks></remarks>
    Private _BackColorCashed As Boolean

    ''' <summary>
    ''' This variable keeps track of the width of the widest text cell. This is important because every text cell in the column
    ''' should be that length.
    ''' </summary>
    ''' <remarks></remarks>
    Private _WidestTextCell As Integer
    Private _HighestTextCell As Integer

#End Region

#Region "Paint"
    ''' <summary>
    ''' This routine draws the row
    ''' </summary>
    ''' <param name="GridGraphics">These are the original graphics used to draw the Sky Cad Grid on the treeview</param>
    ''' <param name="RowOnly">This determines whether the grid formatting must be redrawn. This is because the table
    ''' has already been drawn and only individual rows need to be redrawn (because changes need to show)</param>
    ''' <param name="ForSelection">This determines that this grid row is selected</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Draw(Optional ByVal GridGraphics As Graphics = Nothing,
                         Optional ByVal RowOnly As Boolean = False,
                         Optional ByVal ForSelection As Boolean = False,
                         Optional ByVal RefreshObject As Boolean = False) As Graphics
        '***********************************************************************************************************************

        'Preliminaries
        If Not ParentQuery.ParentTreeView.ShouldResetDisplay(True) Then Return GridGraphics

        'Reset display is an external variable that tells the grid that it should redraw itsself
        'This occurs, for instance, if the row was moved and the ancestors are not expanded anymore etc.
        'First we establish whether we need to delete the regrid
        Dim DisposeOfGraphics As Boolean = False
        Dim TempImage As Bitmap = Nothing
        ' When no Graphics is passed in, this call owns one drawn onto the tree view's background
        ' image. It invalidates and updates the tree view itself, disposes that Graphics and
        ' returns Nothing. When the caller passes a Graphics, the caller keeps ownership and gets
        ' the Graphics back.
        If GridGraphics Is Nothing Then
            DisposeOfGraphics = True
            If (ParentQuery.ParentTreeView.BackgroundImage Is Nothing) Then
                Return Nothing
            Else
                GridGraphics = Graphics.FromImage(ParentQuery.ParentTreeView.BackgroundImage)
                GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            End If
        End If


        'We need to use the object from the database in order to reflect the latest
        'changes in the grid. But if you do not do so, the initial object is used
        If RefreshObject Then
            ' The cached object is replaced by the refreshed one. A Nothing result means the
            ' object cannot be recovered, so the row removes itself, and the check below then ends
            ' the draw.
            _SourceVeltaNoObject = _SourceVeltaNoObject.RefreshObject()
            If _SourceVeltaNoObject Is Nothing Then
                'we need to remove the row from the grid, we are not going to be able to recover it
                Remove()
            End If
        End If
        ' With no valid source this returns Nothing, not the passed Graphics, so callers that
        ' chain the return value get Nothing here.
        If SourceVeltaNoObject Is Nothing OrElse Not SourceVeltaNoObject.IsValid(False, False) Then Return Nothing

        'If the row is not visible on the current tree view, this operation is not applicable
        If IsVisible Then

            'first, draw the row header
            RowHeader.Draw(GridGraphics, ForSelection, RefreshObject)


            'Then we draw the fields in the row - if displayed
            If CellsDisplayed Then
                'If this operation is for selection purpose and the row is expanded, then the fields are not selected - but the rest is!
                Dim SelectFields As Boolean
                ' When the fields are expanded, a selection draw highlights the header but leaves
                ' the cells drawn unselected.
                If ForSelection And FieldsExpanded Then
                    SelectFields = False
                Else
                    SelectFields = ForSelection
                End If

                'We are now going to draw the cell
                For Each GridCell As VeltaNoGridCell In Cells
                    ' Each cell hands back a Graphics, and the returned one is used for the next
                    ' cell and the rest of this draw.
                    GridGraphics = GridCell.Draw(GridGraphics, SelectFields, False)
                Next
            End If
        End If


        'Only draw columns if there is only one table and the row was not deleted
        If RowOnly And ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
            ' Columns are drawn here only for a row-only redraw in grid-row mode. A full draw of
            ' the table draws them separately.
            ParentQuery.DrawColumns(GridGraphics)
        End If

        'Then we draw all its descendants if expanded
        'Like for the fields, if we are selecting, don't draw descendants
        If SubRowsExpanded And RowOnly = False And ForSelection = False Then
            For Each SubQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
                SubQuery.Draw(GridGraphics, False, RefreshObject)
            Next
        End If

        'Draw the included query if the row has subrows below it
        If IncludedQuery IsNot Nothing Then
            ' The included query is redrawn only for selection, so that its selected rows show
            ' too. The contour below is drawn in either case.
            If ForSelection Then
                'If it is for selection, we should also find the selected rows in
                'the included executed query
                IncludedQuery.Draw(GridGraphics, False, RefreshObject)
            End If
            ' The included query gets a 2-pixel grey contour. An associated parent column gets the
            ' same grey at 1 pixel.
            DrawContour(GridGraphics, 2, Color.FromArgb(255, 200, 200, 200))

            'If the row's parent has an associated parent column (i.e. the associated query's column is selectedin the grid)
            'the the associated column should be show for the parent query
        End If

        If ParentQuery.AssociatedParentColumn IsNot Nothing Then
            DrawContour(GridGraphics, 1, Color.FromArgb(255, 200, 200, 200))
        End If

        'If this is the last row in the list, all the columns need to be drawn
        If DisposeOfGraphics AndAlso ParentQuery IsNot Nothing AndAlso ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
            For Each currentcolumn As VeltaNoGridColumn In ParentQuery.Columns.Values
                currentcolumn.Draw(GridGraphics, False)
            Next
        End If
        'At the end of it all

        'After all eventual row related formatting is done, let us find the fartherest point of the drawn rows
        'and update the invalidated area. only refresh if this is not a partial draw. never refresh the whole
        'tree if it is only a partial draw - too slow
        If DisposeOfGraphics Then
            ' Only the row's extended area is invalidated, and Update paints it at once, so a
            ' single-row change does not repaint the whole tree.
            ParentQuery.ParentTreeView.Invalidate(VeltaNoControlDisplayTools.GetGridItemRegion(ExtendedArea))
            ParentQuery.ParentTreeView.Update()

            GridGraphics.Dispose()
            Return Nothing
        Else
            Return GridGraphics
        End If

    End Function


    Public Sub DrawDraggedOver(ByVal GridGraphics As Graphics)

    End Sub

    Public Function GetRowBorderPath() As Drawing2D.GraphicsPath
        Dim BorderPath As Drawing2D.GraphicsPath = Nothing

        Select Case ParentQuery.RowDisplayType
            Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                ' The corner radius is half the minimum row height, so a height of 20 gives a
                ' radius of 10. A grid row outlines its whole area, a tree-view node only its
                ' header, and any other display type returns Nothing.
                BorderPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(DisplayedArea, CInt(ParentQuery.ParentTreeView.MinimumRowHeight / 2))
            Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
                BorderPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(RowHeader.DisplayedArea, CInt(ParentQuery.ParentTreeView.MinimumRowHeight / 2))
        End Select


        Return BorderPath
    End Function

    Private Sub AddCells()

        'What we do here depends on what kind of object we are dealing with. Different object require different information
        Select Case True
            Case ElviNo.VeltaNoObject.VeltaNoTypeTest(SourceVeltaNoObject, GetType(ElviNo.VeltaNoSetting))
                InitialiseDisplayForSetting()
            Case ElviNo.VeltaNoObject.VeltaNoTypeTest(SourceVeltaNoObject, GetType(ElviNo.VeltaNoWorkObject))
                InitialiseDisplayForVeltaNoWorkObject()
            Case ElviNo.VeltaNoObject.VeltaNoTypeTest(SourceVeltaNoObject, GetType(ElviNo.VeltaNoObject))
                InitialiseDisplayForVeltaNoObject()
        End Select


        'In any case, a name cell is always initialised for Settings and VeltaNo Objects. For the name value cells, there
        'are alots of peculiarities, because there are different ways of editing the value depending on whether you have
        'an object or a text setting
        If ParentQuery.SourceQuery IsNot Nothing Then
            For Each ColumnCell As VeltaNoExplorerQueryCell In ParentQuery.SourceQuery.QueryCells.List
                Dim NewGridCell As New VeltaNoGridCell(Me, ColumnCell.Query, 0, ColumnCell.Name, ColumnCell.ColumnHeaderText, ColumnCell, False)
            Next
        End If
    End Sub


    Public Sub InitialiseDisplayForSetting()

        'Cast the source as a setting
        Dim SourceVeltaNoSetting As ElviNo.VeltaNoSetting = DirectCast(SourceVeltaNoObject, ElviNo.VeltaNoSetting)

        'Add the name value cell
        Dim LastCurrentCell As New VeltaNoGridCell(Me, SourceVeltaNoSetting.Name, 0, "Name", "", Nothing, False)

        'Add a cell that gives its interpreted value
        Dim NewGridCell As New VeltaNoGridCell(Me, CType(SourceVeltaNoSetting, ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder), "Interpreted Value", False)

        'Add a cell that gives its uninterpreted value
        NewGridCell = New VeltaNoGridCell(Me, CType(SourceVeltaNoSetting, ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder), "Uninterpreted Value", False)

        'Add a cell that gives its type
        NewGridCell = New VeltaNoGridCell(Me, SourceVeltaNoSetting.ValueType.ToString, 0, "Type", "", Nothing, False)

    End Sub

    Public Sub InitialiseDisplayForVeltaNoObject()

        'For a setting, what has to be displayed us the values of all the displayed settings that are part of it.
        'NOTE: these values are stored in the CachedVeltaNoObjects
        For Each sourceobject As ElviNo.VeltaNoBaseObject In SourceVeltaNoObject.Settings.List
            ' DirectCast throws InvalidCastException if any item in Settings is not a
            ' VeltaNoSetting.
            Dim SourceVeltaNoSetting As ElviNo.VeltaNoSetting = DirectCast(sourceobject, ElviNo.VeltaNoSetting)
            If SourceVeltaNoSetting.Displayed Then
                Dim NewGridCell As New VeltaNoGridCell(Me, CType(SourceVeltaNoSetting, ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder), "", Not SourceVeltaNoSetting.ProcessQueries)
            End If
        Next

    End Sub

    Public Sub InitialiseDisplayForVeltaNoWorkObject()

        'If there is a table query, then the bridge cell needs to be added if the parent object is on terminal level
        SetTerminalStripColumnsIfNeeded()


        Dim SourceWorkObject As ElviNo.VeltaNoWorkObject = DirectCast(SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)

        'Each field should display a field name cell and a field value cell

        For Each PropertyDefinition As ElviNo.VeltaNoPropertyDefinition In SourceWorkObject.Class.AllPropertyDefinitions.List
            If PropertyDefinition.ShouldPropertyBeShownInTreeView(SourceVeltaNoWorkObject) Then
                Dim VeltaNoWorkObjectVH As ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder = SourceWorkObject.Class.AllPropertyDefinitions.Item(PropertyDefinition.CleanName, -1)

                If VeltaNoWorkObjectVH IsNot Nothing Then
                    Dim CurrentCell As VeltaNoGridCell = VeltaNoGridCell.CreateGridCell(Me, VeltaNoWorkObjectVH)

                    'Make the workID bold
                    If VeltaNoWorkObjectVH Is SourceWorkObject.WorkIDProperty Then
                        CurrentCell.CellFont = New Font(CurrentCell.CellFont, FontStyle.Bold)
                    End If
                End If

            End If
        Next

    End Sub

    Private Sub SetTerminalStripColumnsIfNeeded()

        ' The bridge cell is added only when there is a source query that asks for the terminal
        ' level bridge, and it is always read-only.
        If ParentQuery.SourceQuery IsNot Nothing AndAlso ParentQuery.SourceQuery.ShowTerminalLevelBridge Then
            Dim BridgeCell As New VeltaNoGridCell(Me, "", 0, "Bridge", "Bdg", Nothing, True)
            BridgeCell.ReadOnly = True
        End If
    End Sub

#End Region


#Region "Hit test"
    Public Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem Implements VeltaNoInterfaces.IVeltaNoUIItem.HitTest
        Try

            'Only return true if the cell is actually hit
            'There are several other possibilities that may be tried before if, for instance, a subrow
            'has been expanded. The subrow is then first tested
            Dim ReturnObject As VeltaNoInterfaces.IVeltaNoUIItem = Nothing


            ' Hit testing goes from the header, to the expanded subrows, to this row's cells, and
            ' the first hit wins. A nested row therefore takes precedence over this row's cells.
            ReturnObject = RowHeader.HitTest(MousePosition, False)
            If ReturnObject IsNot Nothing Then Return ReturnObject

            'If expanded, then we should test all the subrows
            If SubRowsExpanded Then
                For Each CurrentExecutedQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
                    ReturnObject = CurrentExecutedQuery.HitTest(MousePosition, False)
                    If ReturnObject IsNot Nothing Then Return ReturnObject
                Next
            End If

            'The expanded status of the cell only says something about cell name. The whole cell is actually selected.
            'Check if the mouse is in its bounds - if it is, get the type of mouse activity. and Return me
            'If there are several objects in the same area then they are returned as a list
            If CellsDisplayed Then
                For Each GridCell As VeltaNoGridCell In Cells
                    If GridCell.Displayed Then
                        ReturnObject = GridCell.HitTest(MousePosition, False)
                        ' This returns the grid cell itself, not the item that the cell's HitTest
                        ' returned.
                        If ReturnObject IsNot Nothing Then Return GridCell
                    End If
                Next
            End If

        Catch Ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    Public Sub SubHitTest(ByVal MousePosition As Point, ByVal MouseAction As VeltaNoInterfaces.MouseActions, ByVal MouseButton As MouseButtons) Implements VeltaNoInterfaces.IVeltaNoUIItem.SubHitTest
        Select Case MouseAction
            ' A double-click anywhere on the row runs the ribbon template's double-click action.
            ' Every other mouse action only resets the tooltip for this row.
            Case VeltaNoInterfaces.MouseActions.MouseDoubleClick
                'NOT NECESSARY: check if we are in the object frame or row - this is not linked to specific actions

                ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.FormRibbon.RibbonTemplate.ExecuteDoubleClick()

            Case Else
                'This should only happen if the tool tip cell of the grid row (pertaining to the work object itself) is
                'hit
                ParentQuery.ParentTreeView.ResetToolTip(Me)
        End Select

    End Sub

#End Region

    'If both a row and selected blocks exist on a grid, this function takes care of 
    'linking them
    Public Function AttemptLinkWithSelectedGraphicalBlocks() As Boolean

        'Ensure that the source is a work field class and there is an actual VeltaNo form to get the selected
        'graphical blocks from
        If SourceVeltaNoWorkObject Is Nothing OrElse SourceVeltaNoWorkObject.Class Is Nothing OrElse
            Not SourceVeltaNoWorkObject.Class.IsSubClassOf("Work field classes", True) Then Return False
        ' Linking goes ahead only for work objects whose class is a subclass of "Work field
        ' classes", on a tree view inside an editor form.
        If ParentQuery Is Nothing OrElse ParentQuery.ParentTreeView Is Nothing Then Return False

        Dim ParentEditor As GalveLix.VeltaNoEditorForm = TryCast(VeltaNoControlDisplayTools.GetParentVeltaNoForm(ParentQuery.ParentTreeView), GalveLix.VeltaNoEditorForm)

        'If there is a valid source grid row, it is firstable a VeltaNo editor, secondly it should have selected blocks to link to
        If ParentEditor Is Nothing Then Return False
        If ParentEditor.GraphicalBlockToLink IsNot Nothing AndAlso ParentEditor.GraphicalBlockToLink.Count > 0 Then
            ' The user function call opened here is closed after linking under the same name. Keep
            ' the two names matched.
            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("LinkWorkObjects", True)

            Dim ListedBlock As ElviNo.VeltaNoGraphicalBlock = Nothing
            For Each SingleBlock As ElviNo.VeltaNoGraphicalBlock In ParentEditor.GraphicalBlockToLink.List
                ' Blocks that are not VeltaNoWorkBlock are not linked, but they are still cleared
                ' from the selection below.
                Dim TestBlock As ElviNo.VeltaNoWorkBlock = TryCast(SingleBlock, ElviNo.VeltaNoWorkBlock)
                If TestBlock IsNot Nothing Then
                    TestBlock.LinkWithWorkObject(SourceVeltaNoWorkObject, True, False, False)
                End If
            Next
            'Now that something has been selected, let's clear down the selection
            ParentEditor.GraphicalBlockToLink.Clear()
            ParentEditor.SetToIdle(True, True)
            CloseUserFunctionCall("LinkWorkObjects", True)
            Return True
        Else
            'There is nothing to link with, and nothing was done!
            Return False
        End If
    End Function

    Public Sub SetSelection()
        'Nothing happens when the cell is selected, as it is the whole object that's selected.
        'When the whole object is selected. Everything that is shown, gets activated.
        'The exception the collapsed cells.

        'if the row is already displayed and control is down, then the row should be de-selected
        If Selected AndAlso My.Computer.Keyboard.CtrlKeyDown AndAlso
            ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count > 1 Then
            ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.RemoveFromSelectedItems(SourceVeltaNoObject, False)
        Else
            Selected = True
        End If
    End Sub


#Region "Dimensions"

    Public Sub SetWidestTextCell(ByVal CurrentCell As VeltaNoGridCell)
        Dim NewWidth As Integer
        ' The cell gets 20 pixels of padding, so text 80 wide gives 100. For list value holders
        ' the widest list item is used when it is wider.
        Dim CalculatedWidth As Integer = CurrentCell.CellTextSize.Width + 20

        If CurrentCell.SourceVeltaNoValueHolder IsNot Nothing Then
            If (CurrentCell.SourceVeltaNoValueHolder.ListType <> VeltaNoSetting.ListTypes.None) Then
                NewWidth = CurrentCell.GetWidestListItem(CurrentCell.SourceVeltaNoValueHolder, CurrentCell.CellFont, Me.SourceVeltaNoObject)
                If CalculatedWidth < NewWidth Then CalculatedWidth = NewWidth
            End If
        End If

        If CalculatedWidth > _WidestTextCell Then _WidestTextCell = CalculatedWidth
        ' The column takes this cell's width, which can be less than _WidestTextCell.
        ' _WidestTextCell only ever grows.
        CurrentCell.Column.Width = CalculatedWidth

    End Sub

    Public Sub SetHighestTextCell(ByVal CurrentCell As VeltaNoGridCell)
        ' The cell gets 5 pixels of padding, so text 15 high gives a cell height of 20.
        ' _HighestTextCell only ever grows.
        Dim CalculatedHeight As Integer = CurrentCell.CellTextSize.Height + 5
        CurrentCell.CellHeight = CalculatedHeight
        If CalculatedHeight > _HighestTextCell Then _HighestTextCell = CalculatedHeight
    End Sub

    Public Function GetFartherestDimensions() As Point
        'Start with the row header
        Dim FarthestX As Integer
        ' Both values start at 0, so the header's right and bottom edges are the baseline.
        ' Displayed cells and expanded subrows can only raise them.
        If FarthestX < RowHeader.Right Then FarthestX = RowHeader.Right
        Dim FarthestY As Integer
        If FarthestY < RowHeader.Bottom Then FarthestY = RowHeader.Bottom

        'Then the cells, if displayed
        If CellsDisplayed Then
            ' The row's own right edge counts only when its cells are displayed.
            If FarthestX < Right Then FarthestX = Right
            For Each GridCell As VeltaNoGridCell In Cells
                If FarthestX < GridCell.Right Then FarthestX = GridCell.Right
                If FarthestY < GridCell.Bottom Then FarthestY = GridCell.Bottom
            Next
        End If

        'Then the subrows, if expanded
        If SubRowsExpanded Then
            For Each SubQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
                Dim SubDimensions As Point = SubQuery.GetFartherestDimensions()
                If FarthestX < SubDimensions.X Then FarthestX = SubDimensions.X
                If FarthestY < SubDimensions.Y Then FarthestY = SubDimensions.Y
            Next
        End If

        Return New Point(FarthestX, FarthestY)
    End Function

#End Region

    Public Sub SetGridToolTip() Implements IVeltaNoUIItem.SetGridToolTip

    End Sub

    Private Function GetCorrespondingExecutedQuery(ByVal ExplorerQuery As VeltaNoExplorerQuery) As VeltaNoGridRowExecutedQuery
        For Each CurrentExecutedQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
            If CurrentExecutedQuery.SourceQuery.IsValid(False, False) Then
                ' Names are compared trimmed and case-insensitively. Invalid source queries are
                ' skipped, and the first match wins.
                If CurrentExecutedQuery.SourceQuery.Name.Trim.ToUpper = ExplorerQuery.Name.Trim.ToUpper Then
                    Return CurrentExecutedQuery
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Function GetRowAbove() As VeltaNoGridRow
        Dim RowAbove As VeltaNoGridRow = Nothing
        Dim RowIndex As Integer = ParentQuery.Rows.IndexOf(Me)

        ' For the first row, the row above is the last row of the preceding sibling query under
        ' the same parent row. It is Nothing when this query is the first one.
        If RowIndex = 0 Then
            'The row above is the last row of the previous executed query
            Dim PreviousQuery As VeltaNoGridRowExecutedQuery = GetPreviousExecutedQuery()
            If PreviousQuery Is Nothing Then
                RowAbove = Nothing
            Else
                RowAbove = PreviousQuery.Rows(PreviousQuery.Rows.Count - 1)
            End If
        Else
            RowAbove = ParentQuery.Rows(RowIndex - 1)
        End If

        Return RowAbove
    End Function

    Private Function GetPreviousExecutedQuery() As VeltaNoGridRowExecutedQuery
        Dim PreviousQuery As VeltaNoGridRowExecutedQuery = Nothing
        Dim QueryIndex As Integer = ParentQuery.ParentRow.ExecutedQueries.IndexOf(ParentQuery)
        If QueryIndex = 0 Then
            ' A query at index 0 has no predecessor among its parent row's executed queries.
            Return Nothing
        Else
            Return ParentQuery.ParentRow.ExecutedQueries(QueryIndex - 1)
        End If
    End Function

    Public Sub ResetPositions()
        ' Clearing these flags makes the next reads recompute the positions. The reset cascades to
        ' the header, the subqueries and the cells, and also drops the cached back colour.
        _LeftCalculated = False
        _TopCalculated = False
        _WidthCalculated = False
        _HeightCalculated = False

        If RowHeader IsNot Nothing Then RowHeader.ResetPositions()

        For Each SubQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
            SubQuery.ResetPositions()
        Next

        For Each GridCell As VeltaNoGridCell In Cells
            GridCell.ResetPositions()
        Next

        _BackColorCashed = False
    End Sub

    Public Sub FreezeCalculatedPositions()
        ' The current values are marked as final, so they are not recomputed until ResetPositions
        ' runs.
        _LeftCalculated = True
        _TopCalculated = True
        _WidthCalculated = True
        _HeightCalculated = True
    End Sub

    Private Sub CalculateArea()
        'Reading the positions forces them to be calculated
        Dim CalculatedValue As Integer = Left
        CalculatedValue = Top
        CalculatedValue = Width
        CalculatedValue = Height
        FreezeCalculatedPositions()
    End Sub

End Class
