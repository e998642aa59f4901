' Moves, copies or reparents the items selected in a PictureBox-based graphical editor, driven by
' the shared MouseDelta or by a key press. MoveSelectedObjects runs a chain of guard checks and
' then takes one of three paths: it hands the move to a mouse-captured construction point, it
' calls CopySelectedObjects when Ctrl is held, or it calls UpdateLayoutInstancesParentBeforeMove
' and then moves every selected element. The routines share the form's selection list,
' MouseOverItem, Session.GraphicalElementsBeingMoved and VeltaNoGlobalStuff.MouseDelta. An Exit
' Sub inside the Try leaves the sub at once, so MouseDelta is reset and the user function call
' closed only when the Try body runs to its end or throws.
Option Strict Off
Imports System.Windows.Forms
Imports System
Imports Microsoft.VisualBasic
Imports WW.Cad.Drawing
Imports System.Collections.Generic
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model
Imports System.Drawing
Imports WW.Cad.Drawing.GDI
Imports System.Drawing.Imaging
Imports WW.Math

Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces
Partial Public Class VeltaNoGraphicalDisplay
    Inherits System.Windows.Forms.PictureBox

	Private Sub MoveSelectedObjects(Optional ByVal FromKeyPress As Boolean = False)

        Try
            ' No mouse movement and no captured construction point means there is nothing to move.
            ' `And` evaluates both operands here.
            If MouseDelta.IsEmpty And VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is Nothing Then
                Exit Sub
            End If

            If GetView Is Nothing OrElse GetView.ParentVeltaNoForm Is Nothing Then Exit Sub

            If GetView.ParentVeltaNoForm.AreSelectedObjectsGraphicalElements = False Then
                Exit Sub
            End If

            ' Only the first selected item's root object is checked, so one package member at the
            ' head of the selection blocks the whole move.
            If GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count > 0 Then
                Dim SourceVeltaNoObject As VeltaNoObject = GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject
                If SourceVeltaNoObject.RootObject IsNot Nothing Then
                    If SourceVeltaNoObject.RootObject.Environment.IsPackage Then
                        Session.ShowMessage(SourceVeltaNoObject.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Invalidate()
                        Exit Sub
                    End If
                End If
            End If

            If GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count > 0 Then
                Dim SourceVeltaNoObject As VeltaNoObject = GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject
                If SourceVeltaNoObject.RootObject IsNot Nothing Then
                    ' Only the LockedObjectEdited status blocks the move. Other lock statuses let
                    ' it through.
                    If SourceVeltaNoObject.RootObject.IsObjectRevisionLocked(SourceVeltaNoObject.RootObject.ConfigurationTools) = VeltaNoBaseObject.RevisionLockStatuses.LockedObjectEdited Then
                        Session.ShowMessage(SourceVeltaNoObject.RootObject.DisplayedLabel & " is revision locked.  Can't move/copy object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Invalidate()
                        Exit Sub
                    End If
                End If
            End If

            If GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count > 0 Then
                Dim SourceVeltaNoObject As VeltaNoObject = GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject
                Dim GS As VeltaNoGraphicalObject = TryCast(SourceVeltaNoObject.Parent, VeltaNoGraphicalObject)
                ' A status of zero or more from the session cancels the move. It sets
                ' MoveCancelled and closes the "MoveSelectedObjects" call before that call has
                ' been initialised at the step below.
                If GS IsNot Nothing AndAlso Session.GetViewerStatusForFunctionCall("EditObject:" & GS.Class.Name, True) > -1 Then
                    Session.CloseUserFunctionCall("MoveSelectedObjects")
                    Invalidate()
                    MoveCancelled = True
                    Exit Sub
                End If
            End If

            If GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count > 0 Then
                Dim SourceVeltaNoObject As VeltaNoObject = GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject
                Dim GS As VeltaNoGraphicalObject = TryCast(SourceVeltaNoObject.Parent, VeltaNoGraphicalObject)
                ' This is the same test as above, made against the class of the parent's root work
                ' object instead of the parent's own class.
                If GS IsNot Nothing AndAlso Session.GetViewerStatusForFunctionCall("EditObject:" & GS.RootWorkObject.Class.Name, True) > -1 Then
                    Session.CloseUserFunctionCall("MoveSelectedObjects")
                    Invalidate()
                    MoveCancelled = True
                    Exit Sub
                End If
            End If

            ' The presence of any thumbnail viewer item in the selection aborts the move silently,
            ' with no message and no invalidate.
            For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                Dim TI As VeltaNoThumbnailViewerItem = TryCast(UIItem, VeltaNoThumbnailViewerItem)
                If TI IsNot Nothing Then Exit Sub
            Next

            ' This check applies when no construction point is captured or the captured one is a
            ' position point.
            If VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is Nothing OrElse VeltaNoConstructionPoint.MouseCapturedConstructionPoint.IsPosition Then

                For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                    Dim SU As IVeltaNoGraphicalEditorItem = TryCast(UIItem, IVeltaNoGraphicalEditorItem)
                    If SU IsNot Nothing Then
                        If SU.SourceVeltaNoObject Is RootGraphicalEditorItem.SourceVeltaNoGraphicalObject Then Exit Sub 'This is the item that was initially clicked!
                    End If
                Next
            End If

            Session.InitialiseUserFunctionCall("MoveSelectedObjects")

            Dim MoveAction As Boolean = True
            ' MoveAction is constant True, so this branch runs exactly when a construction point
            ' is captured. The Else branch handles ordinary moves and copies.
            If MoveAction = (VeltaNoConstructionPoint.MouseCapturedConstructionPoint IsNot Nothing) Then 'True means Moving and not Grabbing a ConstructionPoint but a CP has not been grabbed. Moving is done by the VeltaNoConstructionPoint class
                ' While a rail or wire duct is being inserted, the captured construction point is
                ' not moved at all.
                If Not (InsertingRail Or InsertingWireDuct) Then
                    ' The point moves in its own natural context, by ConstructionPointMouseDelta
                    ' rather than MouseDelta, and without grid snapping.
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint.Move(VeltaNoConstructionPoint.MouseCapturedConstructionPoint.GetNaturalGraphicalContext(), VeltaNoConstructionPoint.ConstructionPointMouseDelta, ZoomRatio, VeltaNoGraphicalElement.GridSnapStatuses.NoSnap)
                    ' A fresh editor item for the point's parent object is built in the root
                    ' object's context for that sub-element and marked selected.
                    Dim GraphicalContext As VeltaNoDictionary = RootGraphicalEditorItem.SourceVeltaNoGraphicalObject.GetGraphicalContextForSubElement(VeltaNoConstructionPoint.MouseCapturedConstructionPoint.ParentGraphicalObject)
                    Dim NewItem As VeltaNoGraphicalEditorItem = New VeltaNoGraphicalEditorItem(VeltaNoConstructionPoint.MouseCapturedConstructionPoint.ParentGraphicalObject, Me, GraphicalContext)
                    NewItem.Selected = True
                End If
            Else
                Dim CopiedObjects As New List(Of VeltaNoGraphicalObject)

                ' This must run before copying or reparenting, because both of those replace the
                ' selection. The session list therefore records the items as they were before the
                ' move.
                FlagGraphicalObjectsBeingMoved()
                ' Holding Ctrl copies instead of moving, unless a construction point is among the
                ' selected items.
                If My.Computer.Keyboard.CtrlKeyDown = True AndAlso ConstructionPointsSelected() = False Then
                    'User wants to copy selected objects
                    CopiedObjects = CopySelectedObjects()
                    ' A Nothing result leaves the selection cleared by CopySelectedObjects and
                    ' skips the ribbon refresh. An empty list also ends with an empty selection.
                    If CopiedObjects IsNot Nothing Then
                        GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
                        For Each GraphicalObject As VeltaNoGraphicalObject In CopiedObjects
                            Dim UIItem As VeltaNoGraphicalEditorItem = New VeltaNoGraphicalEditorItem(GraphicalObject, Me)
                            GetView.ParentVeltaNoForm.AddToSelectedItems(UIItem, True, True)
                        Next
                        GetView.ParentVeltaNoForm.SetRibbon()
                    End If
                Else
                    Dim LayoutInstances As List(Of VeltaNoGraphicalEditorItem) = New List(Of VeltaNoGraphicalEditorItem)
                    ' A key-press move skips reparenting, so LayoutInstances stays empty and no
                    ' justification happens later. MoveFromKeyPress is set here and is not reset
                    ' in this sub.
                    If Not (FromKeyPress) Then
                        LayoutInstances = UpdateLayoutInstancesParentBeforeMove()
                    Else 'keypress.  Don't update the layout instance
                        Session.MoveFromKeyPress = True
                    End If

                    Dim dicTopObjects As New VeltaNoDictionary

                    'Populate the list 'dicTopObjects' with the top most objects that will be graphically moved
                    For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                        If UIItem.SourceVeltaNoObject Is Nothing Then Continue For
                        Dim GreUIItem As VeltaNoGraphicalEditorItem = TryCast(UIItem, VeltaNoGraphicalEditorItem)
                        If GreUIItem IsNot Nothing Then
                            If Not (MouseDelta.IsEmpty) And (GreUIItem.SourceVeltaNoGraphicalElement IsNot Nothing AndAlso GreUIItem.SourceVeltaNoGraphicalElement.IsValid) Then
                                dicTopObjects.Add(GreUIItem.SourceVeltaNoObject)
                                Dim GraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(UIItem, VeltaNoGraphicalEditorItem)
                                If GraphicalEditorItem IsNot Nothing Then
                                    Dim Connection As VeltaNoConnection = TryCast(UIItem.SourceVeltaNoObject, VeltaNoConnection)
                                    If Connection IsNot Nothing Then
                                        For Each OPR As VeltaNoOPR In Connection.GetConnectedOPRs(True).List
                                            dicTopObjects.Add(OPR) 'For now
                                        Next
                                    End If
                                End If
                            End If

                            Continue For
                        End If
                    Next

                    ' Objects pulled in above, such as OPRs connected to a moved connection, are
                    ' added to the selection so the move loop below moves them too. Each entry
                    ' must convert to VeltaNoGraphicalElement, or the loop throws into the outer
                    ' Catch.
                    For Each Element As VeltaNoGraphicalElement In dicTopObjects.List
                        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.ContainsVeltaNoObject(Element) Then Continue For
                        Dim NewItem As VeltaNoGraphicalEditorItem = New VeltaNoGraphicalEditorItem(Element, Me, Element.GetNaturalGraphicalContext())
                        GetView.ParentVeltaNoForm.AddToSelectedItems(NewItem, True, True)
                    Next

                    ' The loop walks the selection by index from last to first, and it includes
                    ' items added by the loop above.
                    For i As Integer = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count - 1 To 0 Step -1
                        Dim SU As IVeltaNoUIItem = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(i)
                        If SU.SourceVeltaNoObject Is Nothing Then Continue For

                        Dim GreUIItem As VeltaNoGraphicalEditorItem = TryCast(SU, VeltaNoGraphicalEditorItem)
                        If GreUIItem IsNot Nothing Then
                            If Not (MouseDelta.IsEmpty) And (GreUIItem.SourceVeltaNoGraphicalElement IsNot Nothing AndAlso GreUIItem.SourceVeltaNoGraphicalElement.IsValid) Then
                                Dim RootGraphicalElement As VeltaNoGraphicalElement = RootGraphicalEditorItem.SourceVeltaNoGraphicalElement
                                ' The root element's caches are reset before each individual move,
                                ' not once per drag.
                                RootGraphicalElement.ResetGraphicalCashes()
                                ' Each element moves in its own graphical context. The snap status
                                ' is worked out from the view and the full set of top objects, and
                                ' dicTopObjects is passed on so Move can see what else is moving.
                                GreUIItem.SourceVeltaNoGraphicalElement.Move(GreUIItem.GraphicalContext, MouseDelta, ZoomRatio, GreUIItem.SourceVeltaNoGraphicalElement.GetPertinentSnapStatus(GetView(False), dicTopObjects), dicTopObjects, False, True)
                            End If
                            Continue For
                        End If
                    Next

                    ' Justification runs only after every element has moved, so each reparented
                    ' instance is aligned in its new parent block at its final position.
                    For Each LayoutInstanceItem As VeltaNoGraphicalEditorItem In LayoutInstances
                        Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(LayoutInstanceItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
                        If LayoutInstance IsNot Nothing Then LayoutInstance.ParentLayoutBlock.JustifyChildInstance(LayoutInstance)
                    Next
                End If 'MoveAction
            End If

            Dim DontInvalidate As Boolean = False
            ' Hit testing is repeated at the last unadjusted mouse position so the hover item
            ' reflects the objects' new places. ShouldMouseOverItemBeEvaluated can set
            ' DontInvalidate.
            If ShouldMouseOverItemBeEvaluated(DontInvalidate) Then 'This is to show connection points in the new position
                Dim hitResult As IVeltaNoUIItem = HitTest(GetOffSetPosition(PreviousUnadjustedMousePosition), MouseActions.MouseOver)
                SetMouseOverItem(TryCast(hitResult, VeltaNoGraphicalEditorItem))
                SetMouseOverIndirectlySelectedItem()
            End If

        Catch err As Exception
        End Try
        ' Resetting to (0,0) makes the next call's MouseDelta.IsEmpty guard see no movement until
        ' a new delta is stored.
        VeltaNoGlobalStuff.MouseDelta = New System.Drawing.Point()

        CloseGraphicalEditorUserFunctionCall("MoveSelectedObjects")


    End Sub

    ''' <summary>
    ''' Returns True as soon as any selected editor item wraps a construction point. Items that are
    ''' not editor items are ignored. An empty selection gives False.
    ''' </summary>
    Private Function ConstructionPointsSelected() As Boolean
        For Each SU As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim UIItem As VeltaNoGraphicalEditorItem = TryCast(SU, VeltaNoGraphicalEditorItem)
            If UIItem IsNot Nothing Then
                Dim CP As VeltaNoConstructionPoint = TryCast(UIItem.SourceVeltaNoObject, VeltaNoConstructionPoint)
                If CP IsNot Nothing Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reparents selected layout instances by cut and paste into the layout block under the mouse,
    ''' or into the main block when nothing is hovered, and returns the new editor items. If there
    ''' is no main block, a construction point is captured, or any selected item is not an editor
    ''' item with a layout instance, it returns an empty list and changes nothing.
    ''' </summary>
    Private Function UpdateLayoutInstancesParentBeforeMove() As List(Of VeltaNoGraphicalEditorItem)

        Dim ResultList As List(Of VeltaNoGraphicalEditorItem) = New List(Of VeltaNoGraphicalEditorItem)

        If MainLayoutBlock Is Nothing Then Return ResultList
        If VeltaNoConstructionPoint.MouseCapturedConstructionPoint IsNot Nothing Then Return ResultList

        If GetView Is Nothing Then Return ResultList
        If GetView.ParentVeltaNoForm Is Nothing Then Return ResultList

        Dim SelectedGraphicalEditorItems As List(Of VeltaNoGraphicalEditorItem) = New List(Of VeltaNoGraphicalEditorItem)
        For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim GraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(UIItem, VeltaNoGraphicalEditorItem)
            ' A single non-layout item in the selection cancels reparenting for every item.
            If GraphicalEditorItem Is Nothing Then Return ResultList
            If GraphicalEditorItem.SourceLayoutInstance Is Nothing Then Return ResultList
            SelectedGraphicalEditorItems.Add(GraphicalEditorItem)
        Next

        Dim NewItemsList As List(Of VeltaNoGraphicalEditorItem) = New List(Of VeltaNoGraphicalEditorItem)

        For i As Integer = SelectedGraphicalEditorItems.Count - 1 To 0 Step -1
            Dim GreItem As VeltaNoGraphicalEditorItem = SelectedGraphicalEditorItems(i)
            ' Any Return inside this loop hands back the items already reparented by earlier
            ' iterations, which are already selected in place of the old items.
            If GreItem Is Nothing Then Return ResultList
            ' A stretchable layout instance is never reparented, and it stops the processing of
            ' any remaining items.
            If TypeOf (GreItem.SourceVeltaNoGraphicalObject) Is VeltaNoStretchableLayoutInstance Then Return ResultList
            Dim NewParentLayoutInstance As VeltaNoGraphicalEditorItem = Nothing
            Dim NewParentLayoutBlock As VeltaNoLayoutBlock = Nothing
            ' With nothing hovered, the root editor item and MainLayoutBlock become the target.
            If MouseOverItem Is Nothing Then
                NewParentLayoutInstance = RootGraphicalEditorItem
                NewParentLayoutBlock = MainLayoutBlock
            Else 'potential new parent
                NewParentLayoutInstance = TryCast(MouseOverItem, VeltaNoGraphicalEditorItem)
                If NewParentLayoutInstance Is Nothing Then Return ResultList
                Dim NewParentInstance As VeltaNoLayoutInstance = TryCast(NewParentLayoutInstance.SourceVeltaNoObject, VeltaNoLayoutInstance)
                If NewParentInstance Is Nothing Then Return ResultList
                ' The target block is the block that the hovered instance is an instance of, not
                ' the block that contains it.
                NewParentLayoutBlock = NewParentInstance.InstanceOf
                If NewParentLayoutBlock Is Nothing Then Return ResultList
                If NewParentInstance IsNot Nothing Then
                    If NewParentLayoutInstance.GraphicalContext.Signature.Contains(GreItem.GraphicalContext.Signature) Then Return ResultList 'the potential new parent is a child of the object that is being moved
                Else 'the new parent is the main layout block
                    NewParentLayoutInstance = RootGraphicalEditorItem
                    NewParentLayoutBlock = MainLayoutBlock
                End If
            End If

            Dim ObjectItemToBeMoved As VeltaNoGraphicalEditorItem = Nothing
            Dim UIItem As VeltaNoGraphicalEditorItem = SelectedGraphicalEditorItems(i)
            If UIItem Is Nothing Then Return ResultList
            Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(UIItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
            If LayoutInstance IsNot Nothing AndAlso LayoutInstance.EnforcedParent = True Then
                Return ResultList 'Can't move layout instance whose parent is enforced.  Default row is standard, etc.
            End If
            If UIItem IsNot Nothing AndAlso UIItem.SourceVeltaNoObject IsNot Nothing Then
                ' An item already inside the target block is left where it is and is not cut.
                If UIItem.SourceVeltaNoObject.Parent IsNot NewParentLayoutBlock Then
                    If UIItem IsNot Nothing Then
                        ' The stored position is the item's offset from the new parent instance.
                        ' For example, an item at (150,80) with a target instance at (100,30) gets
                        ' StoredPosition (50,50).
                        Dim X As Integer = UIItem.SourceVeltaNoGraphicalElement.GetContextPosition(UIItem.GraphicalContext).X - NewParentLayoutInstance.SourceVeltaNoGraphicalElement.GetContextPosition(NewParentLayoutInstance.GraphicalContext).X
                        Dim Y As Integer = UIItem.SourceVeltaNoGraphicalElement.GetContextPosition(UIItem.GraphicalContext).Y - NewParentLayoutInstance.SourceVeltaNoGraphicalElement.GetContextPosition(NewParentLayoutInstance.GraphicalContext).Y
                        Dim NewPosInOldParent As Point = New Point(X, Y)
                        UIItem.SourceVeltaNoGraphicalElement.StoredPosition = NewPosInOldParent
                        ObjectItemToBeMoved = UIItem
                        ' The old item leaves the selection before the cut; the pasted item
                        ' joins it below. At the end the selection is replaced by the pasted items.
                        GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Remove(UIItem)

                    End If
                End If
            End If

            If ObjectItemToBeMoved IsNot Nothing Then
                Dim Element As VeltaNoGraphicalElement = ObjectItemToBeMoved.SourceVeltaNoGraphicalElement
                ' The target's context is copied before the cut so that the cut cannot alter it.
                Dim dicGraphicalContext As VeltaNoDictionary = New VeltaNoDictionary(NewParentLayoutInstance.GraphicalContext)

                Element.Cut() 'The Cut operation updates the absolute positioning of Element
                ' Only the first pasted object is used, and it becomes the single replacement for
                ' this item.
                Dim PastedItems As List(Of VeltaNoObject) = NewParentLayoutBlock.Paste()
                If PastedItems IsNot Nothing AndAlso PastedItems.Count > 0 Then
                    Dim NewVeltaNoGraphicalElement As VeltaNoGraphicalElement = TryCast(PastedItems(0), VeltaNoGraphicalElement)
                    If NewVeltaNoGraphicalElement IsNot Nothing Then
                        ' The target block is appended unless it is already the last context
                        ' entry, and then the pasted element is appended. This gives the path from
                        ' the target instance through its block to the new element.
                        If dicGraphicalContext.List(dicGraphicalContext.Count - 1) IsNot NewParentLayoutBlock Then
                            dicGraphicalContext.Add(NewParentLayoutBlock)
                        End If
                        dicGraphicalContext.Add(NewVeltaNoGraphicalElement)
                        Dim UINewItem As VeltaNoGraphicalEditorItem = New VeltaNoGraphicalEditorItem(NewVeltaNoGraphicalElement, Me, dicGraphicalContext)
                        NewItemsList.Add(UINewItem)
                        ResultList.Add(UINewItem)
                        GetView.ParentVeltaNoForm.AddToSelectedItems(UINewItem, True, True, True)
                    End If
                End If
            End If

        Next

        ' The selection is rebuilt from the new items only, which drops any item that was not
        ' reparented.
        If NewItemsList.Count > 0 Then
            GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
            For Each UIItem As VeltaNoGraphicalEditorItem In NewItemsList
                GetView.ParentVeltaNoForm.AddToSelectedItems(UIItem, True, True, True)
            Next

            GetView.ParentVeltaNoForm.SetRibbon()

        End If

        If ResultList.Count > 0 Then
            ' The first new item becomes the hover item, so later hit tests in MoveSelectedObjects
            ' start from the reparented object.
            MouseOverItem = ResultList(0)
        End If

        Return ResultList
    End Function


    ''' <summary>
    ''' Asks for a number of copies and makes that many rounds of clipboard copy and paste. Each
    ''' round pastes into the selected items' parent element, or into the root object, and moves the
    ''' pasted objects by MouseDelta. Each round copies the objects pasted in the round before, so
    ''' with 3 copies, round two copies round one's results.
    ''' </summary>
    Private Function CopySelectedObjects() As List(Of VeltaNoGraphicalObject)
        Dim LVeltaNoGraphicalObjects As List(Of VeltaNoGraphicalObject) = New List(Of VeltaNoGraphicalObject)

        Try
            Dim NumberOfCopies As Integer
            Try
                ' Under Option Strict Off the reply is converted to Integer. Input that cannot be
                ' converted throws, and an empty list is returned before anything changes.
                NumberOfCopies = VeltaNoGlobalStuff.Session.GetUserInput_OLD("Number of copies:", "1", MessageBoxButtons.OKCancel)
            Catch ex As Exception
                Return LVeltaNoGraphicalObjects
            End Try

            Dim dic As VeltaNoDictionary = New VeltaNoDictionary
            Dim ParentGraphicalElement As VeltaNoGraphicalElement = Nothing
            For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
                ' The paste target is the parent of the first selected item whose parent is a
                ' graphical element. Later items' parents are ignored.
                If ParentGraphicalElement Is Nothing Then ParentGraphicalElement = TryCast(UIItem.SourceVeltaNoObject.Parent, VeltaNoGraphicalElement)
                Dim GraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(UIItem, VeltaNoGraphicalEditorItem)
                If GraphicalEditorItem IsNot Nothing Then
                    Dim SourceGraphicalObject As VeltaNoGraphicalObject = GraphicalEditorItem.SourceVeltaNoGraphicalObject
                    LVeltaNoGraphicalObjects.Add(SourceGraphicalObject)
                End If
            Next

            'Deselect the selected objects so that the copy/paste mechanism works off the clipboard
            GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()

            LVeltaNoGraphicalObjects = VeltaNoGraphicalObject.SortGraphicalElementsByPositionOnSheet(LVeltaNoGraphicalObjects)

            GetView.ParentVeltaNoEditorForm.UserActionInProcess = True
            For i As Integer = 1 To NumberOfCopies

                ' Clearing the clipboard each round keeps the paste limited to this round's
                ' copies.
                Session.ClipBoard.Clear() 'Clear the clipboard

                'First, copy into clipBoard the selected LVeltaNoObjects
                For Each GraphicalObject As VeltaNoGraphicalObject In LVeltaNoGraphicalObjects
                    GraphicalObject.Copy()
                Next

                'Clear LVeltaNoGraphicalObjects because they have to be recreated
                LVeltaNoGraphicalObjects.Clear()

                'Then, paste the copied objects, into current clipBoard, in the selected window
                Dim CopiedObjects As List(Of VeltaNoObject)
                If ParentGraphicalElement IsNot Nothing Then
                    CopiedObjects = ParentGraphicalElement.Paste()
                Else
                    CopiedObjects = RootGraphicalEditorItem.SourceVeltaNoObject.Paste()
                End If

                ' A Nothing paste returns Nothing, so the caller skips reselection. An empty paste
                ' returns the list that was just cleared.
                If CopiedObjects Is Nothing Then Return Nothing
                If CopiedObjects.Count = 0 Then Return LVeltaNoGraphicalObjects 'This happens when a drag and drop was cancelled

                ' CopyInProcess is True only while the pasted objects of one round are being
                ' positioned.
                VeltaNoGraphicalObject.CopyInProcess = True
                For Each CopiedVeltaNoObject As VeltaNoObject In CopiedObjects
                    Dim CopiedGraphicalObject As VeltaNoGraphicalObject = TryCast(CopiedVeltaNoObject, VeltaNoGraphicalObject)
                    If CopiedGraphicalObject IsNot Nothing Then

                        'Position the pasted object
                        LVeltaNoGraphicalObjects.Add(CopiedGraphicalObject)
                        ' Pasted objects move in the root item's context, without snapping, by the
                        ' same MouseDelta that was used for the drag.
                        CopiedGraphicalObject.Move(RootGraphicalEditorItem.GraphicalContext, MouseDelta, ZoomRatio, VeltaNoGraphicalElement.GridSnapStatuses.NoSnap)
                    End If
                Next
                VeltaNoGraphicalObject.CopyInProcess = False
            Next

            GetView.ParentVeltaNoEditorForm.UserActionInProcess = False
        Catch ex As Exception

        End Try
        Return LVeltaNoGraphicalObjects
    End Function

    Private Sub FlagGraphicalObjectsBeingMoved()
        ' The session list is rebuilt from scratch from the elements of the current selection, and
        ' non-editor items are skipped.
        Session.GraphicalElementsBeingMoved.Clear()
        For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim GraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(UIItem, VeltaNoGraphicalEditorItem)
            If GraphicalEditorItem IsNot Nothing Then Session.GraphicalElementsBeingMoved.Add(GraphicalEditorItem.SourceVeltaNoGraphicalElement)
        Next
    End Sub

    ''' <summary>
    ''' Decides which hovered editor item becomes MouseOverItem. A Nothing argument, or the root
    ''' object itself, clears the hover item. While dragging, a hovered construction point is
    ''' replaced by an item for its parent object.
    ''' </summary>
    Private Sub SetMouseOverItem(CurrentMouseOverUIItem As VeltaNoGraphicalEditorItem)
        If CurrentMouseOverUIItem Is Nothing Then MouseOverItem = Nothing : Exit Sub
        Dim Form As VeltaNoForm = GetView.ParentVeltaNoForm

        If CurrentMouseOverUIItem IsNot Nothing Then
            If CurrentMouseOverUIItem.SourceVeltaNoObject Is RootGraphicalEditorItem.SourceVeltaNoObject Then
                CurrentMouseOverUIItem = Nothing
                MouseOverItem = Nothing
                Exit Sub
            End If
            Dim CP As VeltaNoConstructionPoint = TryCast(CurrentMouseOverUIItem.SourceVeltaNoObject, VeltaNoConstructionPoint)
            If CP IsNot Nothing AndAlso MouseDelta.IsEmpty = False Then
                Dim SubGraphicalContext As VeltaNoDictionary = New VeltaNoDictionary(CurrentMouseOverUIItem.GraphicalContext)
                ' Dropping the last context entry, the point itself, leaves the context of its
                ' parent object.
                SubGraphicalContext.Remove(SubGraphicalContext.Count - 1)
                CurrentMouseOverUIItem = New VeltaNoGraphicalEditorItem(CP.ParentGraphicalObject, Me, SubGraphicalContext)
            End If

            Dim CPt As VeltaNoConnectionPoint = TryCast(CurrentMouseOverUIItem.SourceVeltaNoObject, VeltaNoConnectionPoint)
            ' Select Case True takes the first case that holds, so the order of the cases sets the
            ' priority.
            Select Case True
                ' While dragging, hovering over any selected object clears the hover item.
                Case MouseDelta.IsEmpty = False AndAlso Form.SelectedVeltaNoUIItems.ContainsVeltaNoObject(CurrentMouseOverUIItem.SourceVeltaNoObject)
                    MouseOverItem = Nothing
                Case CPt IsNot Nothing
                    If IsGraphicalObjectSelected(CP.ParentGraphicalElement) = True Or VeltaNoGlobalStuff.Session.ConnectionPointsDisplay = True Then
                        MouseOverItem = CurrentMouseOverUIItem

                    End If
                ' A construction point becomes the hover item only when there is no drag and its
                ' parent element is selected.
                Case CP IsNot Nothing
                    If MouseDelta.IsEmpty = True Then
                        If IsGraphicalObjectSelected(CP.ParentGraphicalElement) = True Then
                            MouseOverItem = CurrentMouseOverUIItem
                        End If
                    End If
                ' During rail or wire duct insertion, hovering a stretchable instance targets its
                ' parent layout block with the context trimmed by one entry, unless that block is
                ' the root object.
                Case CurrentMouseOverUIItem.SourceLayoutInstance IsNot Nothing AndAlso (InsertingRail = True Or InsertingWireDuct = True)
                    If CurrentMouseOverUIItem.SourceLayoutInstance.Stretchable = True Then
                        If CurrentMouseOverUIItem.SourceLayoutInstance.ParentLayoutBlock IsNot Nothing AndAlso CurrentMouseOverUIItem.SourceLayoutInstance.ParentLayoutBlock IsNot RootGraphicalEditorItem.SourceVeltaNoObject Then
                            Dim SubGraphicalContext As VeltaNoDictionary = New VeltaNoDictionary(CurrentMouseOverUIItem.GraphicalContext)
                            SubGraphicalContext.Remove(SubGraphicalContext.Count - 1)
                            MouseOverItem = New VeltaNoGraphicalEditorItem(CurrentMouseOverUIItem.SourceLayoutInstance.ParentLayoutBlock, Me, SubGraphicalContext)
                        End If
                    End If
                Case MouseOverItem Is Nothing
                    MouseOverItem = CurrentMouseOverUIItem
                ' The hover item changes only when the object differs and no drag is in progress.
                ' During a drag the previous hover item is kept.
                Case CurrentMouseOverUIItem.SourceVeltaNoObject IsNot MouseOverItem.SourceVeltaNoObject And MouseDelta.IsEmpty = True
                    MouseOverItem = CurrentMouseOverUIItem
            End Select
        End If


    End Sub
End Class
