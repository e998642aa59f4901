' Builds new drawing content on an editor display from the current selection and mouse clicks, and
' holds the supporting state logic for objects still being created. Blocks and sub-schematics are
' made from the selected objects and the first clicked point. Paste either goes straight into a
' selected item or sets up a placement offset for later. Clicks add construction points one at a
' time, counting NumberOfConstructionPointForCreation down and sharing
' VeltaNoConstructionPoint.MouseCapturedConstructionPoint with RemoveConstructionPoint and
' ResetObjectInCreation. DrawRotateIconIfNeeded stores CenterOfRotation, which
' GetAngleBetweenLines reads, so the icon must be drawn before an angle is measured.
Imports System.Math
Imports System.Drawing.Drawing2D
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox

#Region "Private methods"

#Region "Creation functions"

#Region "Blocks"

    ''' <summary>
    ''' Returns the new block, or Nothing when the click count is wrong, the selection has no
    ''' parent, creation fails, or any exception is caught.
    ''' </summary>
    Private Function CreateBlockAfterClicks(ClickedPoints As List(Of Point)) As VeltaNoGraphicalBlock

        Try

            'Set the block stuff
            If ClickedPoints.Count <> CInt(BlockCreatingClass.GetOverloadedSettingByName("Required points for creation").Value(True)) Then
                Return Nothing
            End If
            'Get the selected objects
            Dim SelectedGraphicalObjects As New List(Of VeltaNoGraphicalObject)
            ' The selection is copied here because it is cleared on the next line.
            For Each ChildSelectedGraphicalObject As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
                SelectedGraphicalObjects.Add(ChildSelectedGraphicalObject.SourceVeltaNoObject)
            Next
            ' Clearing happens before any later check, so every failed attempt from here on leaves
            ' nothing selected.
            GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
            Dim BlockPosition As Point
            'Add objects not already in a block to a block 
            Dim SourceGraphicalObject As VeltaNoGraphicalObject = SelectedGraphicalObjects(0).ParentGraphicalObject
            If SourceGraphicalObject Is Nothing Then
                Return Nothing
            End If
            If Not ClickedPoints Is Nothing Then
                If ClickedPoints.Count > 0 Then
                    BlockPosition = RootGraphicalEditorItem.GetScaledMousePosition(ClickedPoints(0), True)
                    BlockPosition = ClickedPoints(0)
                End If
            End If
            Dim CreatedBlock = VeltaNoGraphicalBlock.CreateBlock(SourceGraphicalObject, SelectedGraphicalObjects, RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, BlockCreatingClass, BlockPosition)
            If CreatedBlock Is Nothing Then
                Return Nothing
            End If
            If Not CreatedBlock.IsValid Then
                Return Nothing
            End If
            ' A failed creation is rolled back through Session.Undo and the display is redrawn
            ' before returning Nothing.
            If CreatedBlock.CreationError Then
                'Cancel block creation
                Session.ShowMessage("An error occured while attempting to create the block." + vbCrLf + vbCrLf + "Block creation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Session.Undo()
                Invalidate()
                Return Nothing
            End If
            ' Wrapping the block in an editor item owned by this display and marking it selected
            ' makes the new block the current selection.
            Dim NewSkyGraphicalCreatedBlock As VeltaNoGraphicalEditorItem = New VeltaNoGraphicalEditorItem(CreatedBlock, Me)
            NewSkyGraphicalCreatedBlock.Selected = True
            ' Resetting the idle functions ends the block creation mode once a block exists.
            GetView.ParentVeltaNoEditorForm.ResetIdleFunctions()
            Invalidate()
            Return CreatedBlock
        Catch ex As Exception

        End Try
        ' Only reached when an exception was swallowed by the empty Catch above.
        Return Nothing
    End Function

#End Region

#Region "Sub schematics"

    ''' <summary>
    ''' Turns the selected graphical objects into a saved grouping file, removes the grouping from
    ''' this schematic and registers the file in the current library.
    ''' </summary>
    Private Sub CreateSubSchematicAfterClicks(ClickedPoints As List(Of Point))

        Dim GraphicalGroupingClass As VeltaNoClass = SourceVeltaNoObject.Environment.GetClassByName("Graphical grouping")
        If GraphicalGroupingClass Is Nothing Then
            Session.ShowMessage("Can't locate Graphical grouping class." + vbCrLf + vbCrLf + "Block creation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The next free catalogue name is offered as the default file name; cancelling the dialog
        ' returns Nothing and exits before anything changes.
        Dim CatalogueID As String = GraphicalGroupingClass.Catalogue.GetNextAvailableItemName()
        Dim FilePath As String = Session.ActiveUI.ShowSaveAsFileDialog(GraphicalGroupingClass.Catalogue.Path, CatalogueID)
        If FilePath Is Nothing Then
            Exit Sub
        End If

        'Get the selected objects
        Dim SelectedGraphicalObjects As New List(Of VeltaNoGraphicalObject)
        For Each ChildSelectedGraphicalObject As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            ' Non-graphical selected items are skipped, and the method stops if none remain.
            Dim NewGraphicalObject As VeltaNoGraphicalObject = TryCast(ChildSelectedGraphicalObject.SourceVeltaNoObject, VeltaNoGraphicalObject)
            If NewGraphicalObject IsNot Nothing Then
                SelectedGraphicalObjects.Add(NewGraphicalObject)
            End If
        Next
        If SelectedGraphicalObjects.Count = 0 Then
            Exit Sub
        End If
        Dim BlockPosition As Point
        Dim SourceGraphicalObject As VeltaNoGraphicalObject = SelectedGraphicalObjects(0).ParentGraphicalObject
        If SourceGraphicalObject Is Nothing Then
            Exit Sub
        End If
        If ClickedPoints IsNot Nothing Then
            If ClickedPoints.Count > 0 Then
                ' Only the first click is used; with no clicks BlockPosition stays at (0,0).
                BlockPosition = ClickedPoints(0)
            End If
        End If

        ' Refresh stays suspended while the grouping is built; each exit from here on sets
        ' SuspendRefresh back to False, and any new exit path must do the same.
        Session.SuspendRefresh = True
        Dim KeepDictionaries As Boolean = True
        Dim CreatedSubSchematic As New VeltaNoGraphicalGrouping(Session.SavingFolder, SelectedGraphicalObjects, False, False, KeepDictionaries, BlockPosition)
        If CreatedSubSchematic Is Nothing Then
            Session.SuspendRefresh = False
            Exit Sub
        End If
        If Not CreatedSubSchematic.IsValid Then
            Session.SuspendRefresh = False
            Exit Sub
        End If
        ' As with blocks, a creation error is rolled back with Session.Undo before refresh is
        ' resumed.
        If CreatedSubSchematic.CreationError Then
            'Cancel block creation
            Session.ShowMessage("An error occured while attempting to create sub-schematic." + vbCrLf + vbCrLf + "Block creation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Session.Undo()
            Invalidate()
            Session.SuspendRefresh = False
            Exit Sub
        End If

        ' The catalogue ID becomes the chosen file name without its folder or extension, so
        ' "Pump.xml" gives "Pump".
        CreatedSubSchematic.CatalogueIDProperty.SetValue(CreatedSubSchematic, IO.Path.GetFileNameWithoutExtension(FilePath))
        CreatedSubSchematic.Save()

        ' The object returned by RefreshObject after saving supplies the catalogue ID and file
        ' path, and it is deleted from the current schematic.
        Dim SavedObject As VeltaNoGraphicalGrouping = TryCast(CreatedSubSchematic.RefreshObject, VeltaNoGraphicalGrouping)
        Dim SavedCatalogueID As String = SavedObject.CatalogueIDProperty.GetValue(SavedObject)
        If SavedObject IsNot Nothing Then
            SavedObject.DeleteObject(False, False, True, False)
        End If

        Dim FileName As String = SavedObject.FilePath
        'Handle files not in library
        Dim TargetLibraryFolder As VeltaNoLibraryFolder = Nothing, IsFileInLibrary As Boolean = False
        ' The library is only updated when the parent UI is an editor form; otherwise the file is
        ' saved but not added to a library.
        Dim Editor As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)
        If Editor IsNot Nothing Then
            ' A file that is not yet in the library makes the user pick a folder; for a file
            ' already there, TargetLibraryFolder stays Nothing when passed on.
            IsFileInLibrary = Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.IsGraphicalObjectInLibrary(FileName, False)
            If Not IsFileInLibrary Then
                GetView.ParentVeltaNoForm.ShowMessage(SourceVeltaNoObject.Session.Messages.GetMessage("VeltaNoGraphicalEditorItem_Save"))
                TargetLibraryFolder = Editor.AskForLibraryFolder()
            End If
            Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.ReplaceOrAddGraphicalObject(SavedObject, TargetLibraryFolder)
        End If

        ' Cached values of the top-level object are reset because the selected objects have moved
        ' into the grouping.
        RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.TopLevelParentGraphicalObject.ResetCashedValues(True)

        Session.SuspendRefresh = False
        ' The saved catalogue ID is registered as the prompt variable "CatalogueID" just before
        ' the save message is shown.
        Session.Prompts.Variables.Add("CatalogueID", SavedCatalogueID)
        Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_SaveMessage"))

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Chooses between pasting straight into the first selected graphical item and arming a
    ''' placement paste at the mouse.
    ''' </summary>
    Public Sub InitialiseGraphicalDisplayPaste()
        Dim Editor As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm()
        If Editor Is Nothing Then
            Exit Sub
        End If
        Dim SelectedGraphicalEditorItem As VeltaNoGraphicalEditorItem = Nothing
        For Each SelectedVeltaNoUIItem As IVeltaNoUIItem In Editor.SelectedVeltaNoUIItems.InnerList
            SelectedGraphicalEditorItem = TryCast(SelectedVeltaNoUIItem, VeltaNoGraphicalEditorItem)
            If SelectedGraphicalEditorItem IsNot Nothing Then
                Exit For
            End If
        Next
        If SelectedGraphicalEditorItem Is Nothing Then
            Exit Sub
        End If
        Dim CopiedObjectsAreGraphicalItems As Boolean = True
        ' Every copied object must be a text object for a direct paste; an empty clipboard leaves
        ' the flag True.
        For Each CopiedVeltaNoObject As VeltaNoObject In Session.ClipBoard.CopiedObjets.CopiedSourceObjects
            Dim CopiedVeltaNoTextObject As VeltaNoTextObject = TryCast(CopiedVeltaNoObject, VeltaNoTextObject)
            If CopiedVeltaNoTextObject Is Nothing Then
                CopiedObjectsAreGraphicalItems = False
                Exit For
            End If
        Next

        ' The direct path needs a selected item other than the root and text-only clipboard
        ' contents; And does not short-circuit, so both sides are evaluated.
        If (Not (SelectedGraphicalEditorItem Is RootGraphicalEditorItem) And CopiedObjectsAreGraphicalItems) = True Then
            'Graphical object are to be pasted
            Session.InitialiseUserFunctionCall("Paste graphical object", True)
            Dim CreatedObjects As List(Of VeltaNoObject) = SelectedGraphicalEditorItem.SourceVeltaNoObject.Paste(False)
            If CreatedObjects Is Nothing Then
                Exit Sub
            End If
            If CreatedObjects.Count = 0 Then
                Exit Sub
            End If
            For Each CreatedObject As VeltaNoObject In CreatedObjects
                Dim CreatedTextObject As VeltaNoTextObject = TryCast(CreatedObject, VeltaNoTextObject)
                If CreatedTextObject IsNot Nothing Then
                    ' Pasted text is stored relative to the target item: text shown at (150,80) in
                    ' a target shown at (100,50) is stored at (50,30).
                    Dim NewPositionX As Integer = CreatedTextObject.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject).X - SelectedGraphicalEditorItem.SourceVeltaNoGraphicalElement.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement).X
                    Dim NewPositionY As Integer = CreatedTextObject.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject).Y - SelectedGraphicalEditorItem.SourceVeltaNoGraphicalElement.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement).Y
                    CreatedTextObject.StoredPosition = New Point(NewPositionX, NewPositionY)
                End If
            Next
            CloseGraphicalEditorUserFunctionCall("Paste graphical object")
        Else
            ' Otherwise the top-left copied object, found using the grid snap, sets PasteOffSet
            ' and PasteInitialised, and the display is redrawn with the paste pending.
            Dim TopLeftMostCopiedItem As VeltaNoGraphicalObject = Session.ClipBoard.GetTopLeftMostCopiedGraphicalObjectPosition(GetView.SnapToGrid(False))
            If TopLeftMostCopiedItem Is Nothing Then
                Exit Sub
            End If
            PasteOffSet = TopLeftMostCopiedItem.Position.StoredPosition
            PasteInitialised = True
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Measures the counter-clockwise angle in whole degrees from the first rotate click to the
    ''' current mouse position, around CenterOfRotation.
    ''' </summary>
    Private Function GetAngleBetweenLines() As Integer

        ' Click Y values are measured from the bottom edge so that Atan2 gets an upward Y axis.
        Dim FirstClickY As Integer = Height - RotateFirstClickedPoint.Y
        Dim CurrentClickY As Integer = Height - RotateCurrentMousePosition.Y

        Dim SlopeLine1 As Double = Math.Atan2(FirstClickY - CenterOfRotation.Y, RotateFirstClickedPoint.X - CenterOfRotation.X)
        Dim SlopeLine2 As Double = Math.Atan2(CurrentClickY - CenterOfRotation.Y, RotateCurrentMousePosition.X - CenterOfRotation.X)
        Dim Val1 As Double = SlopeLine2 - SlopeLine1

        ' A negative difference is moved into 0 to 2π, so the result runs 0 to 360; a line at 90°
        ' moved to 45° gives -π/4, which becomes 7π/4, or 315.
        If Val1 < 0 Then Val1 = 2 * Math.PI + Val1
        Dim AngleBetweenLines As Double = 180 * Val1 / Math.PI
        ' The Double is converted by the Integer return type, so the angle is rounded to a whole
        ' degree.
        Return AngleBetweenLines
    End Function

    ''' <summary>
    ''' Draws the rotate icon over the first selected object and records that point as
    ''' CenterOfRotation.
    ''' </summary>
    Private Sub DrawRotateIconIfNeeded(GraphicalDisplayGraphics As Graphics)
        If Not RotateEnabled Then
            Exit Sub
        End If
        If GetView Is Nothing Then
            Exit Sub
        End If
        If GetView.ParentVeltaNoEditorForm Is Nothing Then
            Exit Sub
        End If
        If Not GetView.ParentVeltaNoEditorForm.CheckForRotateEnable() Then
            Exit Sub
        End If
        ' Only the first selected item is used, after CheckForRotateEnable has passed.
        Dim SelectedUiItem As VeltaNoGraphicalEditorItem = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)
        Dim SelectedGraphicalObject As VeltaNoGraphicalObject = TryCast(SelectedUiItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
        Dim SelectedObjectPosition As Point = SelectedGraphicalObject.GetContextPosition(SelectedGraphicalObject.GetNaturalGraphicalContext(Nothing), False, 0)
        ' The object's position is scaled by ZoomRatio, then the root offset (for zoom times
        ' scale) and the display OffSet are added: position (40,20), zoom 2, offset (10,5) and
        ' OffSet (3,0) give (93,45).
        Dim OffSetWithoutScale As Point = RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio * RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.Scale)
        Dim CenterX As Integer = CInt(SelectedObjectPosition.X * ZoomRatio) + OffSetWithoutScale.X
        Dim CenterY As Integer = CInt(SelectedObjectPosition.Y * ZoomRatio) + OffSetWithoutScale.Y
        ' The field is kept for GetAngleBetweenLines, which measures around this point.
        CenterOfRotation = New Point(CenterX, CenterY)
        CenterOfRotation = New Point(CenterOfRotation.X + OffSet.X, CenterOfRotation.Y + OffSet.Y)
        ' Half the icon size is subtracted so that the icon is centred on the rotation point.
        Dim RotateIconLocation As New Point(CenterOfRotation.X - CInt(RotateInActionIcon.Width / 2), CenterOfRotation.Y - CInt(RotateInActionIcon.Height / 2))
        GraphicalDisplayGraphics.DrawImage(RotateInActionIcon, RotateIconLocation)
    End Sub

    ''' <summary>
    ''' Cancels any pending paste or object in creation and makes RibbonItem the active drawing item
    ''' when it is pressed.
    ''' </summary>
    Public Sub ResetObjectInCreation(Optional RibbonItem As VeltaNoRibbonItem = Nothing)
        If Not PasteOffSet.IsEmpty Then
            PasteOffSet = New Point
            Invalidate()
        End If

        ' The half-built object is deleted and its undo entry cancelled only while construction
        ' points are still outstanding; And evaluates both sides.
        If ObjectInCreation IsNot Nothing And NumberOfConstructionPointForCreation <> 0 Then
            ObjectInCreation.DeleteObject(True)
            Session.CancelLastUndoStack()
            PreviousMousePosition = New Point
        End If

        ObjectInCreation = Nothing
        If GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem IsNot Nothing Then
            CloseGraphicalEditorUserFunctionCall(GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem.FunctionCall)
        End If
        ' Passing the already active item keeps it active; any other value returns the old item to
        ' Normal and clears it.
        If GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem IsNot RibbonItem Then
            If GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem IsNot Nothing Then
                GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem.Status = VeltaNoRibbonItem.Statuses.Normal
            End If
            GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem = Nothing
        End If
        ' Only a pressed ribbon item becomes the new active drawing item, and a selection is then
        ' ensured.
        If RibbonItem IsNot Nothing Then
            If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Pressed Then
                GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem = RibbonItem
                GetView.ParentVeltaNoUI.EnsureAnObjectIsSelected()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles one creation click: counts one construction point used and either fixes the captured
    ''' point or starts a new one that follows the mouse.
    ''' </summary>
    Private Sub AddConstructionPointToObject(MousePosition As Point)

        If GetView Is Nothing Then
            Exit Sub
        End If
        If GetView.ParentVeltaNoEditorForm Is Nothing Then
            Exit Sub
        End If

        If ObjectInCreation Is Nothing Then
            ' With nothing in creation yet, the editor's pending drawing object is created first.
            CreatePendingDrawingObject(GetView.ParentVeltaNoEditorForm.DrawingObjectCreationPending)
        End If

        GetView.ParentVeltaNoEditorForm.SetRibbon()
        ' The first view to act claims ViewInAction; a click in any other view while one is active
        ' sets the form idle and is ignored.
        If GetView.ViewInAction Is Nothing Then
            GetView.ViewInAction = GetView
        ElseIf Not GetView.IsActiveView Then
            GetView.ParentVeltaNoForm.SetToIdle()
            Exit Sub
        End If
        Dim NewObjectInCreation As VeltaNoGraphicalObject = ObjectInCreation

        DrawCross = False
        ' The remaining point count drops on every accepted click; RemoveConstructionPoint adds it
        ' back.
        NumberOfConstructionPointForCreation -= 1

        Dim ScaledMouseContextPosition As Point = RootGraphicalEditorItem.GetScaledMousePosition(MousePosition, True)

        If ObjectInCreation Is Nothing Then
            Try
                If Not InitialObjectInCreationConstructionPointsCreated Then
                    NewObjectInCreation.AddConstructionPoint(ScaledMouseContextPosition)
                    InitialObjectInCreationConstructionPointsCreated = True
                Else
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint.Move(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, VeltaNoConstructionPoint.ConstructionPointMouseDelta, ZoomRatio, GetView.SnapToGrid(False))
                End If
                ' Clearing the captured point and the initial-points flag lets the next creation
                ' start from a first click.
                VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
                InitialObjectInCreationConstructionPointsCreated = False
                NewObjectInCreation.ResetInCreation(GetView.ParentVeltaNoUI)
                ' "CreateImage" resets idle functions before the call is closed, while
                ' "CreateLayoutRepresentation" sets the form idle after it.
                Select Case GetView.ParentVeltaNoEditorForm.FormRibbon.GetCurrentIdleFunction
                    Case "CreateImage"
                        GetView.ParentVeltaNoEditorForm.ResetIdleFunctions()
                End Select
                CloseGraphicalEditorUserFunctionCall("AddConstructionPointToObject")
                Select Case GetView.ParentVeltaNoEditorForm.FormRibbon.GetCurrentIdleFunction
                    Case "CreateLayoutRepresentation"
                        GetView.ParentVeltaNoForm.SetToIdle()
                End Select
            Catch ex As Exception

            End Try
        Else
            Try
                Dim MouseDelta As Point = Nothing
                ' The first click places a point at the scaled mouse position and zeroes the
                ' shared mouse delta; later clicks move the captured point by that delta, snapped
                ' to the grid.
                If Not InitialObjectInCreationConstructionPointsCreated Then
                    NewObjectInCreation.AddConstructionPoint(ScaledMouseContextPosition)
                    InitialObjectInCreationConstructionPointsCreated = True
                    VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point
                Else
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint.Move(RootGraphicalEditorItem.GraphicalContext, VeltaNoConstructionPoint.ConstructionPointMouseDelta, GetView.SnapToGrid(False),,, ZoomRatio)
                End If
                ' A fresh point is then added and captured so that it follows the mouse until the
                ' next click.
                VeltaNoConstructionPoint.MouseCapturedConstructionPoint = NewObjectInCreation.AddConstructionPoint(Nothing)
                If ObjectInCreation IsNot Nothing Then
                    ObjectInCreation.AddToCashes(RootGraphicalEditorItem.SourceVeltaNoObject)
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection while a thumbnail insert is pending, selects the tree root when the
    ''' view tray is active, and always redraws.
    ''' </summary>
    Public Sub ResetThumbnailInsertPending()
        If ThumbnailInsertPending Then
            GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
            If GetView.IsViewTrayActiveView Then
                GetView.TreeView.RootRow.Selected = True
            End If
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Drops all three pending link targets and stops drawing the elastic line.
    ''' </summary>
    Public Sub ResetLinkWith()
        If GetView.ParentVeltaNoEditorForm Is Nothing Then
            Exit Sub
        End If
        GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink = Nothing
        GetView.ParentVeltaNoEditorForm.TextObjectToLink = Nothing
        GetView.ParentVeltaNoEditorForm.LayoutInstancesToLink = Nothing
        DrawElastic = False
    End Sub

    ''' <summary>
    ''' Undoes the last creation click by deleting the newest construction point and re-capturing
    ''' the previous one.
    ''' </summary>
    Private Sub RemoveConstructionPoint()
        Try
            If ObjectInCreation Is Nothing Then
                Exit Sub
            End If
            If ObjectInCreation.ConstructionPoints.Count > 0 Then
                ' The last point in the list is the one that was following the mouse.
                Dim ConstructionPointToRemove As VeltaNoConstructionPoint = CType(ObjectInCreation.ConstructionPoints.List(ObjectInCreation.ConstructionPoints.Count - 1), VeltaNoConstructionPoint)
                ConstructionPointToRemove.DeleteObject()
                If ObjectInCreation.ConstructionPoints.Count > 0 Then
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint = CType(ObjectInCreation.ConstructionPoints.List(ObjectInCreation.ConstructionPoints.Count - 1), VeltaNoConstructionPoint)
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint.RelativeX = 1
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint.RelativeY = 1
                Else
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
                End If
                ' This mirrors the decrement in AddConstructionPointToObject, so one more point is
                ' needed again.
                NumberOfConstructionPointForCreation += 1
                ' When a single point is left it is removed too, and the object returns to its
                ' start state with the cross shown: three points go to two, but two go to none.
                If ObjectInCreation.ConstructionPoints.Count = 1 Then
                    ConstructionPointToRemove = CType(ObjectInCreation.ConstructionPoints.List(0), VeltaNoConstructionPoint)
                    ConstructionPointToRemove.DeleteObject()
                    ObjectInCreation.InCreation = True
                    DrawCross = True
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
                    InitialObjectInCreationConstructionPointsCreated = False
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Finds the first item selected in another control whose indirect representation lies under
    ''' the mouse; the first hit wins and Nothing means no hit.
    ''' </summary>
    Private Sub SetMouseOverIndirectlySelectedItem()
        MouseOverLocationFlag = Nothing
        For Each SelectedVeltaNoUIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            If SelectedVeltaNoUIItem.GraphicsOwnerControl IsNot Me Then
                Dim SelectedGraphicalElement As VeltaNoGraphicalElement = TryCast(SelectedVeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalElement)
                If SelectedGraphicalElement IsNot Nothing AndAlso Not SelectedGraphicalElement.InCreation Then
                    ' One candidate is built and tested for each graphical context found for the
                    ' element.
                    For Each GraphicalContext As VeltaNoDictionary In MainVeltaNoGraphicalElement.GetGraphicalContextForObject(SelectedGraphicalElement)
                        Dim IndirectlySelectedItem As New VeltaNoIndirectlySelectedGraphicalEditorItem(SelectedGraphicalElement, Me)
                        If IndirectlySelectedItem.MouseOverLocationFlag(CurrentMousePosition) Then
                            MouseOverLocationFlag = IndirectlySelectedItem
                            Exit Sub
                        End If
                    Next
                End If
                ' Navigation objects are checked as well, but only those whose top-level parent is
                ' this display's root element.
                If Session.ActiveUI.SourceNavigationObject IsNot Nothing Then
                    For Each NavigationElement As VeltaNoGraphicalElement In Session.ActiveUI.SourceNavigationObject.NavigationObjects.List
                        If NavigationElement.TopLevelParentGraphicalElement Is RootGraphicalEditorItem.SourceVeltaNoGraphicalElement Then
                            For Each NavigationContext As VeltaNoDictionary In MainVeltaNoGraphicalElement.GetGraphicalContextForObject(NavigationElement)
                                Dim IndirectlySelectedNavigationItem As New VeltaNoIndirectlySelectedGraphicalEditorItem(NavigationElement, Me)
                                If IndirectlySelectedNavigationItem.MouseOverLocationFlag(CurrentMousePosition) Then
                                    MouseOverLocationFlag = IndirectlySelectedNavigationItem
                                    Exit Sub
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when any selected editor item is not the root; any exception gives False.
    ''' </summary>
    Private Function AreGraphicalItemsSelected() As Boolean
        Try
            For Each SelectedVeltaNoUIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                Dim SelectedGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItem, VeltaNoGraphicalEditorItem)
                If SelectedGraphicalEditorItem IsNot Nothing Then
                    If RootGraphicalEditorItem IsNot Nothing AndAlso SelectedGraphicalEditorItem.SourceVeltaNoObject IsNot RootGraphicalEditorItem.SourceVeltaNoObject Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

    Private Function ShouldSelectionRectangleBeDrawn() As Boolean
        If ZoomWindowEnabled Then
            Return True
        Else
            If GetView.ParentVeltaNoEditorForm Is Nothing Then
                Return False
            Else
                ' And binds tighter than Or, so the grouped part means (nothing in creation and no
                ' items selected) or zoom window or association insertion; a first corner, no pan,
                ' no connection, an empty idle function and no layout are all still required.
                If SelectionRectangleFirstCornerPosition IsNot Nothing And (ObjectInCreation Is Nothing And Not AreGraphicalItemsSelected() Or ZoomWindowEnabled Or AssociationBlockInsertionPending) And Not PanOccured And Not ConnectionInsertionPending And CurrentIdleFunction = "" And Not LayoutPending Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the first selected construction point item; the mouse position is not consulted
    ''' here.
    ''' </summary>
    Private Function GetMouseOverConstructionPoint() As VeltaNoGraphicalEditorItem
        For Each SelectedVeltaNoUIItem As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim SelectedGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItem, VeltaNoGraphicalEditorItem)
            If SelectedGraphicalEditorItem IsNot Nothing Then
                If SelectedGraphicalEditorItem.SourceVeltaNoObject IsNot Nothing AndAlso SelectedGraphicalEditorItem.SourceVeltaNoObject.IsValid Then
                    ' Items are skipped when snapping is on and the angle is not a multiple of 90:
                    ' snap 10 with angle 45 is skipped, but angle 180 or snap 0 is kept.
                    If Not (GetView.SnapToGrid(False) <> 0 And SelectedGraphicalEditorItem.SourceVeltaNoGraphicalElement.Angle Mod 90 <> 0) Then
                        Dim SelectedConstructionPoint As VeltaNoConstructionPoint = TryCast(SelectedGraphicalEditorItem.SourceVeltaNoGraphicalElement, VeltaNoConstructionPoint)
                        If SelectedConstructionPoint IsNot Nothing Then
                            Return SelectedGraphicalEditorItem
                        End If
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The shared construction point shape is cloned before being moved to the point's display
    ''' position, so the template stays unchanged and the caller owns the returned path.
    ''' </summary>
    Private Function GetScaledAndTranslatedConstructionPointSquare(ConstructionPoint As VeltaNoConstructionPoint) As GraphicsPath
        Dim ConstructionPointDisplayPosition As Point = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(ConstructionPoint.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement), False)
        Dim TranslateMatrix As New Matrix()
        TranslateMatrix.Translate(ConstructionPointDisplayPosition.X, ConstructionPointDisplayPosition.Y)
        Dim ConstructionPointSquare As GraphicsPath = CType(VeltaNoConstructionPoint.ConstructionPointPath.Clone(), GraphicsPath)
        ConstructionPointSquare.Transform(TranslateMatrix)
        TranslateMatrix.Dispose()
        Return ConstructionPointSquare
    End Function

#End Region

End Class
