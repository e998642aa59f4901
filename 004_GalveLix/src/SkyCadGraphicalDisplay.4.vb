Imports InputDialogLibrary
Imports ElviNo
Imports ElviNo.SkyCadTooTipsManager
Imports ElviNo.GraphicalObjects
Imports ElviNo.WorkObjects
Imports ElviNo.SkyCadInterfaces
Imports ElviNo.SkyCadEnumerations
Imports RalraRia
Imports WW.Cad.Model.Entities
Imports WW.Cad.Base
Imports WW.Math
Imports System.Runtime.InteropServices

Partial Public Class SkyCadGraphicalDisplay
    Inherits PictureBox
    Implements ISkyCadScrollableControl
    Implements ISkyCadGraphicalDisplay

    ''' <summary>
    ''' Draws a preview of the clipboard objects at the mouse while a paste is pending. It draws
    ''' nothing when the clipboard is empty or holds non-graphical objects.
    ''' </summary>
    Private Sub DrawObjectsToPasteIfNeeded(ByVal GraphicalDisplayGraphics As Graphics)
        If Not SkyCadGlobalStuff.Session.ClipBoard.AreCopiedObjectsGraphicalObjects Then Exit Sub
        If Not PasteInitialised Then Exit Sub
        If SkyCadGlobalStuff.Session.ClipBoard.CopiedObjets.CopiedSourceObjects.Count = 0 Then Exit Sub
        Dim MovingDictionary As New SkyCadDictionary
        MovingDictionary.Add(Me.RootGraphicalEditorItem.SourceSkyCadGraphicalElement)
        Dim ScaledRelatizeOffSet As Point = Me.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(PasteOffSet)
        Dim UnInvertedMousePosition As Point = New Point(CurrentMousePosition.X, Height - CurrentMousePosition.Y)
        ' The paste offset is subtracted so the grabbed point of the copied objects stays under
        ' the cursor. The actual paste applies the same offset.
        Dim ScaledRelativePosition As Point = New Point(UnInvertedMousePosition.X - ScaledRelatizeOffSet.X, UnInvertedMousePosition.Y - ScaledRelatizeOffSet.Y)
        ScaledRelativePosition.Offset(OffSet)
        For Each SkyCadWorkObject As SkyCadWorkObject In SkyCadGlobalStuff.Session.ClipBoard.CopiedObjets.CopiedSourceObjects
            If SkyCadWorkObject.IsValid Then
                Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadWorkObject, SkyCadGraphicalObject)
                If SkyCadGraphicalObject IsNot Nothing Then
                    ' Each object is added to a new dictionary built from MovingDictionary, so
                    ' MovingDictionary itself keeps only the root element across iterations.
                    Dim NewMovingDictionary As New SkyCadDictionary(MovingDictionary)
                    NewMovingDictionary.Add(SkyCadGraphicalObject)
                    SkyCadGraphicalObject.DrawSelected(NewMovingDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, GetView.IsActiveView, ScaledRelativePosition, True, True, True, 0, 1.0, New Point, MainSkyCadGraphicalElement.GetCurrentOffset(ZoomRatio))
                End If
            End If
        Next
    End Sub

    Private Sub DrawListBlockBeingSplit(ByVal GraphicalDisplayGraphics As Graphics)
        If Not ListBlockBeingSplit Then Exit Sub
        Dim InvertedMousePosition As Point = New Point(CurrentMousePosition.X, Height - CurrentMousePosition.Y)
        Dim MovingDictionary As New SkyCadDictionary
        MovingDictionary.Add(GetView.ParentSkyCadEditorForm.ListBlockToSplit)
        GetView.ParentSkyCadEditorForm.ListBlockToSplit.DrawSelected(MovingDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, False, InvertedMousePosition, True, False, True, 0, 1.0, Me.RootGraphicalEditorItem.SourceSkyCadGraphicalElement.GetCurrentOffset(ZoomRatio), Nothing)
    End Sub

    ''' <summary>
    ''' The thumbnail preview is drawn only during a thumbnail insert with the mouse over a
    ''' secondary view, and never during zoom-window or other insertion modes.
    ''' </summary>
    Private Sub DrawGraphicalBlocksToInsertIfNeeded(ByVal GraphicalDisplayGraphics As Graphics)
        If ZoomWindowEnabled Then Exit Sub
        If ConnectionInsertionPending Then Exit Sub
        If AssociationBlockInsertionPending Then Exit Sub
        If CableIndicatorInsertionPending Then Exit Sub
        If Not ThumbnailInsertPending Then Exit Sub
        If Not MouseOverDisplay Then Exit Sub
        If GetView.IsMainView Then Exit Sub
        Dim UserForm As SkyCadEditorForm = TryCast(GetView.ParentSkyCadForm, SkyCadEditorForm)
        ' The first selected UI item is taken as the thumbnail being inserted.
        Dim SkyCadThumbnailViewerItem As SkyCadThumbnailViewerItem = TryCast(UserForm.SelectedSkyCadUIItems(0), SkyCadThumbnailViewerItem)
        ' The preview angle comes from the mouse position, just as the angle of the real insert
        ' does.
        Dim Angle As Integer = RootGraphicalEditorItem.SourceSkyCadGraphicalObject.GetImpliedAngle(SkyCadThumbnailViewerItem.SourceGraphicalObject, LastScaledMousePosition)
        Dim UnInvertedMousePosition As Point = New Point(CurrentMousePosition.X, Height - CurrentMousePosition.Y)
        SkyCadThumbnailViewerItem.DrawSelected(Me, GraphicalDisplayGraphics, BackColor, UnInvertedMousePosition, Angle)
    End Sub

    Public Sub PasteGraphicalObjects()
        CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("PasteGraphicalObjects")
        Try
            Dim ScaledMousePosition As Point = RootGraphicalEditorItem.GetScaledMousePosition(CurrentMousePosition)
            ' The mouse position is converted to scaled coordinates before the paste offset is
            ' removed, matching the preview.
            Dim ScaledPosition As Point = New Point(ScaledMousePosition.X - PasteOffSet.X, ScaledMousePosition.Y - PasteOffSet.Y)
            Dim AssociationDictionary As New SkyCadDictionary(CType(RootGraphicalEditorItem.SourceSkyCadGraphicalElement, SkyCadObject).Paste)
            If AssociationDictionary Is Nothing OrElse AssociationDictionary.Count = 0 Then
                GetView.ParentSkyCadForm.SetToIdle()
                Exit Sub
            End If
            ' CopyInProcess is held True only while the pasted objects are moved.
            SkyCadGraphicalObject.CopyInProcess = True

            GetView.ParentSkyCadForm.SelectedSkyCadUIItems.Clear()
            For Each SkyCadObject As SkyCadObject In AssociationDictionary.List
                Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadObject, SkyCadGraphicalObject)
                If SkyCadGraphicalObject IsNot Nothing AndAlso SkyCadGraphicalObject.IsValid Then
                    ' Snapping is decided per object with the whole pasted set in view.
                    SkyCadGraphicalObject.Move(RootGraphicalEditorItem.GraphicalContext, ScaledPosition, ZoomRatio, SkyCadGraphicalObject.GetPertinentSnapStatus(GetView.GridStatus, AssociationDictionary))
                End If
            Next
            RootGraphicalEditorItem.SourceSkyCadGraphicalElement.ResetCashedValues(True)
            ' Clearing the offset makes the next paste start without a grab offset.
            PasteOffSet = New Point
            SkyCadGraphicalObject.CopyInProcess = False
            RootGraphicalEditorItem.Selected = True
        Catch ex As Exception

        End Try
        CloseGraphicalEditorUserFunctionCall("PasteGraphicalObjects")
    End Sub

    ''' <summary>
    ''' The click is recorded before the count drops, so ProcessFunctionAfterRequiredClicks sees
    ''' every click, including this one.
    ''' </summary>
    Private Sub AddUserClick(ByVal RelativePosition As Point)
        UserClicks.Add(RelativePosition)
        DecreaseExpectedUserClicks()
    End Sub

    ''' <summary>
    ''' Clears the recorded clicks, so each new function starts with an empty click list.
    ''' </summary>
    Private Sub ResetExpectedUserClicks(ByVal NumberOfExpectedClicks As Integer)
        _InitialExpectedUserClicks = NumberOfExpectedClicks
        _RemainingExpectedUserClicks = NumberOfExpectedClicks
        UserClicks.Clear()
    End Sub

    ''' <summary>
    ''' Processing fires only on the exact step to zero. Clicks after that drive the count negative
    ''' and never fire again until a reset. A reset to 0 makes the first click go to -1, so
    ''' processing never runs.
    ''' </summary>
    Private Sub DecreaseExpectedUserClicks()
        _RemainingExpectedUserClicks -= 1
        If _RemainingExpectedUserClicks = 0 Then ProcessFunctionAfterRequiredClicks()
    End Sub

    Private Function InsertPendingthumbnail(ByVal RelativePosition As Point, Optional ByVal ForConnection As Boolean = False, Optional ByVal FromMultiPhase As Boolean = False, Optional ByVal ForInsertionOnAxis As Boolean = False, Optional ByVal ForCableIndicatorInsertion As Boolean = False) As SkyCadGraphicalObject
        If Not ThumbnailInsertPending Then Return Nothing
        Try
            InsertingThumbnail = True
            SelectionRectangleFirstCornerPosition = Nothing
            If GetView.ParentSkyCadForm.SelectedSkyCadUIItems.Count = 0 Then Return Nothing
            Dim CurrentSkyCadThumbnailViewerItem As SkyCadThumbnailViewerItem = CType(GetView.ParentSkyCadForm.SelectedSkyCadUIItems(0), SkyCadThumbnailViewerItem)
            ' A connector pin is not inserted while a "CreateObject:Connector pin" call is active.
            ' That call is closed instead, and Nothing is returned.
            If TypeOf (CurrentSkyCadThumbnailViewerItem.SourceGraphicalObject) Is SkyCadGraphicalConnectorPin Then
                If SkyCadGlobalStuff.Session.GetViewerStatusForFunctionCall("CreateObject:Connector pin") > -1 Then
                    CloseGraphicalEditorUserFunctionCall("CreateObject:Connector pin")
                    Return Nothing
                End If
            End If
            ' Multi-phase, cable-indicator and axis insertions run inside a call their caller
            ' already opened, so only a plain insert opens its own.
            If Not (FromMultiPhase Or ForCableIndicatorInsertion Or ForInsertionOnAxis) Then CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("InsertPendingthumbnail")
            SkyCadGlobalStuff.Session.SuspendRefresh = True
            ' Insertion goes through the same copy-then-paste path as the clipboard. The pasted
            ' list starts with the main object.
            CurrentSkyCadThumbnailViewerItem.SourceSkyCadObject.InternalCopy()
            Dim NewObject As SkyCadGraphicalObject
            Dim AssociationDictionary As List(Of SkyCadObject) = CType(RootGraphicalEditorItem.SourceSkyCadGraphicalObject, SkyCadObject).Paste(False, True, False)
            If AssociationDictionary Is Nothing OrElse AssociationDictionary.Count = 0 Then
                InsertingThumbnail = False
                CloseGraphicalEditorUserFunctionCall("InsertPendingthumbnail")
                Return Nothing
            End If
            'The very first skycad object pasted is the main skycad object
            NewObject = TryCast(AssociationDictionary(0), SkyCadGraphicalObject)
            If NewObject.IsValid() Then
                ' The flag is set only around the move and the angle change, then cleared.
                NewObject.TopLevelParentGraphicalObject.MoveAfterThumbnailInsert = True
                NewObject.Move(RootGraphicalEditorItem.GraphicalContext, RelativePosition, 1)
                ' The angle is computed after the move, from the same call the preview uses, so
                ' the inserted object faces the way the preview showed.
                Dim Angle As Integer = RootGraphicalEditorItem.SourceSkyCadGraphicalObject.GetImpliedAngle(NewObject, RelativePosition)
                NewObject.Angle = Angle
                NewObject.TopLevelParentGraphicalObject.MoveAfterThumbnailInsert = False
                NewObject.JustGotInserted()
            End If

            ' Shift on a plain insert of a work block creates its link at once, the same way a
            ' Shift link does in StartLinkObjects.
            If Not (ForConnection Or ForInsertionOnAxis Or ForCableIndicatorInsertion) AndAlso TypeOf (NewObject) Is SkyCadWorkBlock AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                CType(NewObject, SkyCadWorkBlock).LinkWithWorkObject(Nothing, True)
            End If
            ' For connection, axis and cable-indicator insertions, closing the call and selecting
            ' the result are left to the caller.
            If Not (ForConnection Or ForInsertionOnAxis Or ForCableIndicatorInsertion) Then
                CloseGraphicalEditorUserFunctionCall("InsertPendingthumbnail")
                Dim NewSkyCadGraphicalEditorItem As New GalveLix.SkyCadGraphicalEditorItem(NewObject, Me, Nothing)
                ' While the thumbnail is locked, the selection is left unchanged.
                If Not ThumbnailLocked Then
                    If NewSkyCadGraphicalEditorItem.SourceSkyCadObject IsNot Nothing AndAlso NewSkyCadGraphicalEditorItem.SourceSkyCadObject.IsValid Then
                        NewSkyCadGraphicalEditorItem.Selected = True
                    Else
                        If RootGraphicalEditorItem IsNot Nothing Then
                            RootGraphicalEditorItem.Selected = True
                        End If
                    End If
                End If
            End If

            InsertingThumbnail = False
            SkyCadGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.BlockEditorNoteID, NewObject)
            SkyCadGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.ResponsabilityID, NewObject)
            SkyCadGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.DrawingID, NewObject)
            SkyCadGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.LevelID, NewObject)
            SkyCadGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.LocationID, NewObject)
            SkyCadGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.LinkID, NewObject)
            GetView.ParentSkyCadForm.RefreshSelectedObjects()
            Return NewObject
        Catch ex As Exception
            InsertingThumbnail = False
            Return Nothing
        End Try
    End Function

    Public Sub StartLinkObjects()
        Dim UserForm As SkyCadEditorForm = GetView.ParentSkyCadEditorForm()
        If UserForm Is Nothing Then Exit Sub
        If UserForm.SelectedSkyCadUIItems.Count = 0 Then Exit Sub
        Dim ConnectionToLinkTo As SkyCadWorkObject = Nothing
        ' Holding Shift links at once with no rubber band. Without Shift the items are only
        ' collected, and a second click on the target finishes the link.
        Dim LinkIsSimple As Boolean = My.Computer.Keyboard.ShiftKeyDown
        For Each SkyCadUIItem As ISkyCadUIItem In UserForm.SelectedSkyCadUIItems.InnerList
            Dim SkyCadGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, SkyCadGraphicalEditorItem)
            If SkyCadGraphicalEditorItem Is Nothing Then Continue For
            Dim SourceSkyCadConnection As SkyCadConnection = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadConnection)
            Dim SourceSkyCadWorkBlock As SkyCadWorkBlock = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadWorkBlock)
            Dim SourceSkyCadGraphicalBlock As SkyCadGraphicalBlock = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadGraphicalBlock)
            Dim SourceSkyCadTextObject As SkyCadTextObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadTextObject)
            Dim SourceSkyCadLayoutInstance As SkyCadLayoutInstance = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadLayoutInstance)
            ' Each TypeOf test is on a TryCast result, and TypeOf Nothing is False, so a case
            ' matches only when its cast succeeded. The first matching case wins, so connections
            ' are caught before the graphical-block case.
            Select Case True
                Case TypeOf (SourceSkyCadLayoutInstance) Is SkyCadLayoutInstance
                    If UserForm.LayoutInstancesToLink Is Nothing Then UserForm.LayoutInstancesToLink = New SkyCadDictionary
                    ' ElasticStartPoint is replaced for each item, so the rubber band starts from
                    ' the last collected item.
                    ParentSkyCadContainer.ParentSkyCadForm.ElasticStartPoint = New SkyCadElasticStartPoint(GetView, CType(SourceSkyCadLayoutInstance, SkyCadGraphicalObject).GetBlockMiddlePoint(SkyCadGraphicalEditorItem.GraphicalContext))
                    UserForm.LayoutInstancesToLink.Add(SourceSkyCadLayoutInstance)
                Case TypeOf (SourceSkyCadConnection) Is SkyCadConnection
                    If UserForm.GraphicalBlockToLink Is Nothing Then UserForm.GraphicalBlockToLink = New SkyCadDictionary
                    If SourceSkyCadConnection IsNot Nothing Then
                        If LinkIsSimple Then
                            CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("StartLinkObjects", False)
                            SourceSkyCadConnection.LinkWithCable(Nothing, True)
                            ' The first connection's equipotential becomes the shared target, and
                            ' later selected blocks link to it in the block case below.
                            ConnectionToLinkTo = SourceSkyCadConnection.AssociatedEquipotential
                        End If
                    End If
                    If Not LinkIsSimple Then
                        UserForm.GraphicalBlockToLink.Add(SourceSkyCadGraphicalBlock)
                        ParentSkyCadContainer.ParentSkyCadForm.ElasticStartPoint = New SkyCadElasticStartPoint(GetView, CType(SourceSkyCadGraphicalBlock, SkyCadGraphicalObject).GetBlockMiddlePoint(SkyCadGraphicalEditorItem.GraphicalContext))
                    End If
                Case TypeOf (SourceSkyCadGraphicalBlock) Is SkyCadGraphicalBlock
                    If UserForm.GraphicalBlockToLink Is Nothing Then UserForm.GraphicalBlockToLink = New SkyCadDictionary
                    If SourceSkyCadWorkBlock IsNot Nothing Then
                        If LinkIsSimple Then
                            ' In Shift mode the first block creates a new link, and the object on
                            ' its far side becomes the target for every later selected block.
                            If ConnectionToLinkTo Is Nothing Then
                                CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("StartLinkObjects", False)
                                Dim NewCable As SkyCadRelationalLink = SourceSkyCadWorkBlock.LinkWithWorkObject(Nothing, True)
                                If NewCable IsNot Nothing Then
                                    ConnectionToLinkTo = NewCable.GetLinkedObject(SourceSkyCadWorkBlock)
                                End If
                            Else
                                SourceSkyCadWorkBlock.LinkWithWorkObject(ConnectionToLinkTo, True)
                            End If
                        End If
                    End If
                    If Not LinkIsSimple Then
                        UserForm.GraphicalBlockToLink.Add(SourceSkyCadGraphicalBlock)
                        ParentSkyCadContainer.ParentSkyCadForm.ElasticStartPoint = New SkyCadElasticStartPoint(GetView, CType(SourceSkyCadGraphicalBlock, SkyCadGraphicalObject).GetBlockMiddlePoint(SkyCadGraphicalEditorItem.GraphicalContext))
                    End If
                Case TypeOf (SourceSkyCadTextObject) Is SkyCadTextObject
                    If UserForm.TextObjectToLink Is Nothing Then UserForm.TextObjectToLink = New SkyCadDictionary
                    UserForm.TextObjectToLink.Add(SourceSkyCadTextObject)
                    ParentSkyCadContainer.ParentSkyCadForm.ElasticStartPoint = New SkyCadElasticStartPoint(GetView, CType(SourceSkyCadTextObject, SkyCadGraphicalObject).DisplayedPosition(Me.RootGraphicalEditorItem.SourceSkyCadGraphicalElement))
                ' An unsupported selected item ends the method here, before DrawElastic is set.
                Case Else
                    Exit Sub
            End Select
        Next
        ' A target exists only after a Shift link was made, so the work is already done and the
        ' editor returns to idle.
        If ConnectionToLinkTo IsNot Nothing Then
            CloseGraphicalEditorUserFunctionCall("StartLinkObjects")
            GetView.ParentSkyCadForm.SetToIdle(False)
            Exit Sub
        End If
        If Not LinkIsSimple Then
            DrawElastic = True
        Else
            CloseGraphicalEditorUserFunctionCall("StartLinkObjects")
            GetView.ParentSkyCadForm.SetToIdle(False, False)
            DrawElastic = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every selected item is a graphical editor item and each later item's
    ''' class is a subclass of the first item's class. The first selected item sets the reference
    ''' class, and an empty selection returns False.
    ''' </summary>
    Private Function AreSelectedObjectsLinkWithCompatible() As Boolean
        Dim UserForm As SkyCadEditorForm = GetView.ParentSkyCadEditorForm
        If UserForm Is Nothing Then Return False
        If UserForm.SelectedSkyCadUIItems.Count = 0 Then Return False
        Dim FirstCommonClass As SkyCadGraphicalObject = Nothing
        For Each SkyCadUIItem As ISkyCadUIItem In UserForm.SelectedSkyCadUIItems.InnerList
            Dim SkyCadGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, SkyCadGraphicalEditorItem)
            If SkyCadGraphicalEditorItem Is Nothing Then Return False
            Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadGraphicalObject)
            If FirstCommonClass Is Nothing Then
                FirstCommonClass = SkyCadGraphicalObject
            Else
                If Not SkyCadGraphicalObject.Class.IsSubClassOf(FirstCommonClass.Class.Name) Then Return False
            End If
        Next
        Return True
    End Function

    Public Sub StartFormatPainter()
        If GetView.ParentSkyCadEditorForm Is Nothing Then Exit Sub
        If Not GetView.ParentSkyCadEditorForm.IsSelectedObjectGraphicalObject() Then Exit Sub
        ParentSkyCadContainer.ParentSkyCadForm.ElasticStartPoint = New SkyCadElasticStartPoint(GetView, GetView.ParentSkyCadEditorForm.SourceFormatPainterGraphicalObject.DisplayedPosition(Me.RootGraphicalEditorItem.SourceSkyCadGraphicalElement))
    End Sub

    Private Sub DrawElasticIfNeeded(ByVal GraphicalDisplayGraphics As Graphics, ByVal MousePosition As Point)
        ' When both modes are on, the link rubber band takes priority over the connection
        ' insertion elastic.
        If Not DrawElastic And Not ConnectionInsertionPending Then Exit Sub
        If Not MouseOverDisplay Then Exit Sub
        Dim ScaledMousePosition As Point = RootGraphicalEditorItem.GetScaledMousePosition(MousePosition)
        Select Case True
            Case DrawElastic
                RootGraphicalEditorItem.DrawElastic(GraphicalDisplayGraphics, ParentSkyCadContainer.ParentSkyCadForm.ElasticStartPoint, ScaledMousePosition)
            Case ConnectionInsertionPending
                RootGraphicalEditorItem.DrawConnectionInsertionElastic(GraphicalDisplayGraphics, ScaledMousePosition)
        End Select
    End Sub

    ''' <summary>
    ''' Builds the end points of the parallel bus lines from the first three connection insertion
    ''' points, plus a fourth point or the mouse position. The result has two points per line: a
    ''' start and an end. ConnectionMultiPhaseNumber lines give twice that many points, and a value
    ''' of 0 gives an empty list.
    ''' </summary>
    Private Function GetFinalMultiPhaseCoordinates(Optional ByVal InvertedMousePosition As Point = Nothing) As List(Of Point)
        Dim CoordinatesToReturn As New List(Of Point)
        ' Screen Y is flipped against the control height. For example, Height 600 and Y 100 give
        ' 500.
        Dim Coordinate1 As Point = New Point(ConnectionInsertionPoints(0).X, Height - ConnectionInsertionPoints(0).Y)
        Dim Coordinate2 As Point = New Point(ConnectionInsertionPoints(1).X, Height - ConnectionInsertionPoints(1).Y)
        Dim Coordinate3 As Point = New Point(ConnectionInsertionPoints(2).X, Height - ConnectionInsertionPoints(2).Y)
        Dim Coordinate4 As Point
        ' With only three clicks so far, the fourth point follows the mouse, which lets the bus
        ' preview track the cursor.
        If ConnectionInsertionPoints.Count = 4 Then
            Coordinate4 = New Point(ConnectionInsertionPoints(3).X, Height - ConnectionInsertionPoints(3).Y)
        Else
            Coordinate4 = InvertedMousePosition
        End If
        Dim BusNumberLessOne As Integer = ConnectionMultiPhaseNumber - 1
        Dim DeltaValue As Integer = MainSkyCadGraphicalElement.Environment(True).MultiPhaseSpacing + TempDeltaMultiPhaseSpacing
        ' Coordinate 1  ----<>-----> Coordinate 2
        Dim Vec1 As Point = New Point(Coordinate2.X - Coordinate1.X, Coordinate2.Y - Coordinate1.Y)
        Dim TempPoint1 As Point = New Point(Coordinate1.X, Coordinate1.Y)
        Dim DeltaVec1 As Point
        DeltaVec1.Offset(Vec1.X * DeltaValue, Vec1.Y * DeltaValue)
        ' Coordinate 3  -----<>----> Coordinate 4
        Dim Vec2 As Point = New Point(Coordinate4.X - Coordinate3.X, Coordinate4.Y - Coordinate3.Y)
        Dim TempPoint2 As Point = New Point(Coordinate3.X, Coordinate3.Y)
        Dim DeltaVec2 As Point
        DeltaVec2.Offset(Vec2.X * DeltaValue, Vec2.Y * DeltaValue)
        ' Point is a structure, so each Add stores the current value and the Offset that follows
        ' does not change points already in the list. For 3 phases, line i runs from Coordinate1 +
        ' i*DeltaVec1 to Coordinate3 + i*DeltaVec2, with i from 0 to 2.
        For I As Integer = 0 To BusNumberLessOne
            CoordinatesToReturn.Add(TempPoint1)
            CoordinatesToReturn.Add(TempPoint2)
            TempPoint1.Offset(DeltaVec1)
            TempPoint2.Offset(DeltaVec2)
        Next
        Return CoordinatesToReturn
    End Function

    ''' <summary>
    ''' The second click of a layout-instance link. Clicking anything other than a layout instance
    ''' only repaints. The collected instances become sub-instances of the clicked one under the
    ''' root layout block.
    ''' </summary>
    Private Sub LinkLayoutInstancesTogether(ByVal ClickedObject As ISkyCadUIItem)
        Dim SkyCadLayoutInstance As SkyCadLayoutInstance = TryCast(ClickedObject.SourceSkyCadObject, SkyCadLayoutInstance)
        If SkyCadLayoutInstance Is Nothing Then
            Invalidate()
            Exit Sub
        End If
        If GetView.ParentSkyCadEditorForm.LayoutInstancesToLink Is Nothing Then Exit Sub
        Dim ParentLayoutBlock As SkyCadLayoutBlock = RootGraphicalEditorItem.SourceLayoutBlock
        If ParentLayoutBlock Is Nothing Then Exit Sub
        ' The same string opens and closes this call, so both must stay identical.
        CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("LinkLayoutInstancedTogether")
        SkyCadLayoutInstance.AddAsSubInstance(ParentLayoutBlock, GetView.ParentSkyCadEditorForm.LayoutInstancesToLink)
        CloseGraphicalEditorUserFunctionCall("LinkLayoutInstancedTogether")
    End Sub

    ''' <summary>
    ''' The second click of a block link. Every collected block is linked to the clicked block.
    ''' </summary>
    Private Sub LinkWorkObjects(ByVal ClickedObject As ISkyCadUIItem)
        Dim SkyCadGraphicalBlock As SkyCadGraphicalBlock = TryCast(ClickedObject.SourceSkyCadObject, SkyCadGraphicalBlock)
        If SkyCadGraphicalBlock Is Nothing Then
            Invalidate()
            Exit Sub
        End If
        If GetView.ParentSkyCadEditorForm.GraphicalBlockToLink Is Nothing Then Exit Sub
        CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("LinkWorkObjects")
        Dim LinkedGraphicalBlock As SkyCadGraphicalBlock = Nothing
        For Each SkyCadGraphicalBlock2 As SkyCadGraphicalBlock In GetView.ParentSkyCadEditorForm.GraphicalBlockToLink.List
            SkyCadGraphicalBlock2.LinkWithGraphicalBlock(SkyCadGraphicalBlock)
            LinkedGraphicalBlock = SkyCadGraphicalBlock2
        Next
        ' Navigation moves to the last collected block, or to Nothing if none were collected.
        SkyCadGlobalStuff.Session.ActiveUI.SourceNavigationObject = LinkedGraphicalBlock
        CloseGraphicalEditorUserFunctionCall("LinkWorkObjects")
    End Sub

    ''' <summary>
    ''' The second click of a text link. Every collected text becomes a sub-object of the clicked
    ''' block.
    ''' </summary>
    Private Sub LinkTextObjectToGraphicalBlock(ByVal ClickedObject As ISkyCadUIItem)
        Dim SkyCadGraphicalBlock As SkyCadGraphicalBlock = TryCast(ClickedObject.SourceSkyCadObject, SkyCadGraphicalBlock)
        If SkyCadGraphicalBlock Is Nothing Then
            Invalidate()
            Exit Sub
        End If
        If GetView.ParentSkyCadEditorForm.TextObjectToLink Is Nothing Then Exit Sub
        CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("StartLinkObjects")
        For Each SkyCadTextObject As SkyCadTextObject In GetView.ParentSkyCadEditorForm.TextObjectToLink.List
            SkyCadGraphicalBlock.AddSubObject(SkyCadTextObject, Me.RootGraphicalEditorItem.SourceSkyCadGraphicalElement)
        Next
        CloseGraphicalEditorUserFunctionCall("LinkTextObjects")
        GetView.ParentSkyCadEditorForm.SetToIdle()
    End Sub

    ''' <summary>
    ''' Adds one connection point to the first selected object at the mouse position.
    ''' </summary>
    Public Sub AddConnectionPointToWorkBlock()
        Dim UserForm As SkyCadEditorForm = GetView.ParentSkyCadEditorForm
        If UserForm Is Nothing Then Exit Sub
        If UserForm.SelectedSkyCadUIItems.Count = 0 Then Exit Sub
        If Not UserForm.CanAddConnectionPointsOnSelectedGraphicalObject() Then Exit Sub
        Dim SkyCadUIItemWithConnectionPoint As SkyCadGraphicalEditorItem
        SkyCadUIItemWithConnectionPoint = TryCast(GetView.ParentSkyCadUI.SelectedSkyCadUIItems(0), SkyCadGraphicalEditorItem)
        If SkyCadUIItemWithConnectionPoint Is Nothing Then Exit Sub
        Dim SourceConnectionPointCarrier As ISkyCadConnectionPointCarrier = TryCast(SkyCadUIItemWithConnectionPoint.SourceSkyCadObject, ISkyCadConnectionPointCarrier)
        If SourceConnectionPointCarrier Is Nothing Then Exit Sub
        GetView.ParentSkyCadUI.UserActionInProcess = True
        CType(SkyCadGlobalStuff.Session, SkyCadSession).InitialiseUserFunctionCall("AddConnectionPointToWorkBlock", False)
        ' The mouse position is scaled against the selected item, not the root item.
        Dim ScaledSkyCadUIItemMousePosition As Point = SkyCadUIItemWithConnectionPoint.GetScaledMousePosition(CurrentMousePosition)
        SourceConnectionPointCarrier.AddConnectionPoint(ScaledSkyCadUIItemMousePosition)
        CloseGraphicalEditorUserFunctionCall("AddConnectionPointToWorkBlock")
    End Sub

End Class
