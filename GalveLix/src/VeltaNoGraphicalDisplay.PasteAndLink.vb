' Handles pasting, thumbnail insertion and object linking in the graphical display. While
' painting, it draws previews that follow the mouse: copied objects, a block waiting to be
' inserted, a list block being split, and the rubber-band elastic. Then it commits the matching
' model change, usually between the session's InitialiseUserFunctionCall and
' CloseGraphicalEditorUserFunctionCall. Linking takes two steps: StartLinkObjects collects the
' selection into the editor form's LayoutInstancesToLink, GraphicalBlockToLink or TextObjectToLink
' collections and sets ElasticStartPoint, and a Link* method later uses that collection on the
' clicked target. Multi-click actions count down through ResetExpectedUserClicks, AddUserClick and
' DecreaseExpectedUserClicks.
Imports InputDialogLibrary
Imports ElviNo
Imports ElviNo.VeltaNoTooTipsManager
Imports ElviNo.VeltaNoInterfaces
Imports RalraRia
Imports WW.Cad.Model.Entities
Imports WW.Cad.Base
Imports WW.Math
Imports System.Runtime.InteropServices

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl
    Implements IVeltaNoGraphicalDisplay

    ''' <summary>
    ''' Draws ghost copies of the clipboard's graphical objects at the mouse during an armed paste.
    ''' It draws only when the clipboard holds graphical objects, PasteInitialised is set and at
    ''' least one source object was copied. The draw position is the mouse with Y flipped to Height
    ''' - Y, minus the display-relative PasteOffSet, then shifted by OffSet. Example: Height 600,
    ''' mouse (100, 150) and relative offset (20, 30) give (80, 420) before OffSet is applied.
    ''' </summary>
    Private Sub DrawObjectsToPasteIfNeeded(ByVal GraphicalDisplayGraphics As Graphics)
        If Not VeltaNoGlobalStuff.Session.ClipBoard.AreCopiedObjectsGraphicalObjects Then Exit Sub
        If Not PasteInitialised Then Exit Sub
        If VeltaNoGlobalStuff.Session.ClipBoard.CopiedObjets.CopiedSourceObjects.Count = 0 Then Exit Sub
        Dim MovingDictionary As New VeltaNoDictionary
        ' The root element heads the moving set, so each object below is drawn with the root plus
        ' itself as the moving dictionary.
        MovingDictionary.Add(Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement)
        Dim ScaledRelatizeOffSet As Point = Me.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(PasteOffSet)
        ' The mouse Y is flipped against the control height, matching the bottom-up coordinates
        ' that PasteGraphicalObjects also uses through the scaled mouse position.
        Dim UnInvertedMousePosition As Point = New Point(CurrentMousePosition.X, Height - CurrentMousePosition.Y)
        Dim ScaledRelativePosition As Point = New Point(UnInvertedMousePosition.X - ScaledRelatizeOffSet.X, UnInvertedMousePosition.Y - ScaledRelatizeOffSet.Y)
        ScaledRelativePosition.Offset(OffSet)
        For Each VeltaNoWorkObject As VeltaNoWorkObject In VeltaNoGlobalStuff.Session.ClipBoard.CopiedObjets.CopiedSourceObjects
            ' Invalid work objects are skipped, and the TryCast below also skips copied objects
            ' that are not graphical.
            If VeltaNoWorkObject.IsValid Then
                Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoWorkObject, VeltaNoGraphicalObject)
                If VeltaNoGraphicalObject IsNot Nothing Then
                    ' Each object gets its own dictionary built from MovingDictionary plus that
                    ' object, and MovingDictionary itself is never added to inside the loop.
                    Dim NewMovingDictionary As New VeltaNoDictionary(MovingDictionary)
                    NewMovingDictionary.Add(VeltaNoGraphicalObject)
                    VeltaNoGraphicalObject.DrawSelected(NewMovingDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, GetView.IsActiveView, ScaledRelativePosition, True, True, True, 0, 1.0, New Point, MainVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws the list block being split at the flipped mouse position while ListBlockBeingSplit is
    ''' set, using the root element's current offset at the present ZoomRatio.
    ''' </summary>
    Private Sub DrawListBlockBeingSplit(ByVal GraphicalDisplayGraphics As Graphics)
        If Not ListBlockBeingSplit Then Exit Sub
        Dim InvertedMousePosition As Point = New Point(CurrentMousePosition.X, Height - CurrentMousePosition.Y)
        Dim MovingDictionary As New VeltaNoDictionary
        MovingDictionary.Add(GetView.ParentVeltaNoEditorForm.ListBlockToSplit)
        GetView.ParentVeltaNoEditorForm.ListBlockToSplit.DrawSelected(MovingDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, False, InvertedMousePosition, True, False, True, 0, 1.0, Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio), Nothing)
    End Sub

    ''' <summary>
    ''' Previews the thumbnail about to be inserted. It draws only when no zoom window is active, no
    ''' connection, association block or cable indicator insertion is pending, a thumbnail insert is
    ''' pending, the mouse is over the display and the view is not the main view.
    ''' </summary>
    Private Sub DrawGraphicalBlocksToInsertIfNeeded(ByVal GraphicalDisplayGraphics As Graphics)
        If ZoomWindowEnabled Then Exit Sub
        If ConnectionInsertionPending Then Exit Sub
        If AssociationBlockInsertionPending Then Exit Sub
        If CableIndicatorInsertionPending Then Exit Sub
        If Not ThumbnailInsertPending Then Exit Sub
        If Not MouseOverDisplay Then Exit Sub
        If GetView.IsMainView Then Exit Sub
        Dim UserForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoForm, VeltaNoEditorForm)
        ' The first selected UI item of the editor form is taken as the thumbnail viewer item
        ' being inserted.
        Dim VeltaNoThumbnailViewerItem As VeltaNoThumbnailViewerItem = TryCast(UserForm.SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)
        ' The angle comes from the same GetImpliedAngle used by InsertPendingthumbnail, here fed
        ' with LastScaledMousePosition, so the preview rotates the way the insert will.
        Dim Angle As Integer = RootGraphicalEditorItem.SourceVeltaNoGraphicalObject.GetImpliedAngle(VeltaNoThumbnailViewerItem.SourceGraphicalObject, LastScaledMousePosition)
        Dim UnInvertedMousePosition As Point = New Point(CurrentMousePosition.X, Height - CurrentMousePosition.Y)
        VeltaNoThumbnailViewerItem.DrawSelected(Me, GraphicalDisplayGraphics, BackColor, UnInvertedMousePosition, Angle)
    End Sub

    ''' <summary>
    ''' Commits a paste at the mouse: the root element's Paste result is moved to the scaled mouse
    ''' position minus PasteOffSet, and the root is then selected. The user function call opened
    ''' first is always closed after the Try, whatever path the Try took.
    ''' </summary>
    Public Sub PasteGraphicalObjects() Implements IVeltaNoGraphicalDisplay.PasteGraphicalObjects
        CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("PasteGraphicalObjects")
        Try
            Dim ScaledMousePosition As Point = RootGraphicalEditorItem.GetScaledMousePosition(CurrentMousePosition)
            ' Example: scaled mouse (200, 300) with PasteOffSet (20, 30) moves the pasted set to
            ' (180, 270).
            Dim ScaledPosition As Point = New Point(ScaledMousePosition.X - PasteOffSet.X, ScaledMousePosition.Y - PasteOffSet.Y)
            Dim AssociationDictionary As New VeltaNoDictionary(CType(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, VeltaNoObject).Paste)
            ' An empty paste returns the form to idle, and Exit Try still reaches the close call
            ' after the block.
            If AssociationDictionary Is Nothing OrElse AssociationDictionary.Count = 0 Then
                GetView.ParentVeltaNoForm.SetToIdle()
                Exit Try
            End If
            ' The shared CopyInProcess flag stays True across all the moves below and is set back
            ' to False only after the cached values are reset.
            VeltaNoGraphicalObject.CopyInProcess = True

            ' The previous selection is cleared before the pasted objects move, so only the root
            ' selection set at the end remains.
            GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
            For Each VeltaNoObject As VeltaNoObject In AssociationDictionary.List
                Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoObject, VeltaNoGraphicalObject)
                If VeltaNoGraphicalObject IsNot Nothing AndAlso VeltaNoGraphicalObject.IsValid Then
                    ' Snap status is worked out for each object against the whole pasted set, and
                    ' the grid snap setting is read from the view.
                    VeltaNoGraphicalObject.Move(RootGraphicalEditorItem.GraphicalContext, ScaledPosition, ZoomRatio, VeltaNoGraphicalObject.GetPertinentSnapStatus(GetView.SnapToGrid(False), AssociationDictionary))
                End If
            Next
            ' Cached values on the root element are reset once, after every pasted object has
            ' moved.
            RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.ResetCashedValues(True)
            ' PasteOffSet goes back to zero so the next paste preview starts without an offset.
            PasteOffSet = New Point
            VeltaNoGraphicalObject.CopyInProcess = False
            RootGraphicalEditorItem.Selected = True
        Catch ex As Exception

        End Try
        CloseGraphicalEditorUserFunctionCall("PasteGraphicalObjects")
    End Sub

    ''' <summary>
    ''' Records one click position and counts it down. The click that brings the remaining count to
    ''' zero triggers ProcessFunctionAfterRequiredClicks, and UserClicks already holds that click
    ''' when it runs.
    ''' </summary>
    Private Sub AddUserClick(ByVal RelativePosition As Point)
        UserClicks.Add(RelativePosition)
        DecreaseExpectedUserClicks()
    End Sub

    ''' <summary>
    ''' Sets both the initial and the remaining click counts and drops earlier clicks. Example:
    ''' Reset(2), then two AddUserClick calls take the remaining count 2 → 1 → 0, and the second
    ''' call triggers the processing.
    ''' </summary>
    Private Sub ResetExpectedUserClicks(Optional ByVal NumberOfExpectedClicks As Integer = 0)
        _InitialExpectedUserClicks = NumberOfExpectedClicks
        _RemainingExpectedUserClicks = NumberOfExpectedClicks
        UserClicks.Clear()
    End Sub

    Private Sub DecreaseExpectedUserClicks()
        _RemainingExpectedUserClicks -= 1
        ' Only an exact zero triggers processing. After a reset to the default 0, the first click
        ' makes the count -1 and nothing runs.
        If _RemainingExpectedUserClicks = 0 Then ProcessFunctionAfterRequiredClicks()
    End Sub

    ''' <summary>
    ''' Inserts the pending thumbnail's object at RelativePosition. It copies the source object
    ''' internally, pastes it into the root object, takes the first pasted object as the new object,
    ''' moves it and sets its implied angle. The call is opened only when none of FromMultiPhase,
    ''' ForCableIndicatorInsertion or ForInsertionOnAxis is set. It is closed here only when none of
    ''' ForConnection, ForInsertionOnAxis or ForCableIndicatorInsertion is set, which also covers
    ''' selection and the Shift link. It returns the new object, or Nothing when nothing was
    ''' inserted.
    ''' </summary>
    Private Function InsertPendingthumbnail(Optional ByVal RelativePosition As Point = Nothing, Optional ByVal ForConnection As Boolean = False, Optional ByVal FromMultiPhase As Boolean = False, Optional ByVal ForInsertionOnAxis As Boolean = False, Optional ByVal ForCableIndicatorInsertion As Boolean = False) As VeltaNoGraphicalObject
        If Not ThumbnailInsertPending Then Return Nothing
        Try
            InsertingThumbnail = True
            ' Clearing the first corner ends any rubber-band selection that the insert click might
            ' otherwise have started.
            SelectionRectangleFirstCornerPosition = Nothing
            If GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count = 0 Then Return Nothing
            Dim CurrentVeltaNoThumbnailViewerItem As VeltaNoThumbnailViewerItem = CType(GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)
            ' A connector pin is not inserted while the "CreateObject:Connector pin" call has a
            ' viewer status above -1. That call is closed and Nothing is returned instead.
            If TypeOf (CurrentVeltaNoThumbnailViewerItem.SourceGraphicalObject) Is VeltaNoGraphicalConnectorPin Then
                If VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall("CreateObject:Connector pin") > -1 Then
                    CloseGraphicalEditorUserFunctionCall("CreateObject:Connector pin")
                    InsertingThumbnail = False
                    Return Nothing
                End If
            End If
            If Not (FromMultiPhase Or ForCableIndicatorInsertion Or ForInsertionOnAxis) Then CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("InsertPendingthumbnail")
            ' Refresh stays suspended through the copy, paste and move. The comment in the Catch
            ' block says closing the call clears it.
            VeltaNoGlobalStuff.Session.SuspendRefresh = True
            CurrentVeltaNoThumbnailViewerItem.SourceVeltaNoObject.InternalCopy()
            Dim NewObject As VeltaNoGraphicalObject
            Dim AssociationDictionary As List(Of VeltaNoObject) = CType(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoObject).Paste(False, True, False)
            If AssociationDictionary Is Nothing OrElse AssociationDictionary.Count = 0 Then
                InsertingThumbnail = False
                CloseGraphicalEditorUserFunctionCall("InsertPendingthumbnail")
                Return Nothing
            End If
            'The very first VeltaNo object pasted is the main VeltaNo object
            NewObject = TryCast(AssociationDictionary(0), VeltaNoGraphicalObject)
            If NewObject.IsValid() Then
                ' MoveAfterThumbnailInsert is set on the top-level parent only while the move and
                ' angle are applied, then cleared before JustGotInserted.
                NewObject.TopLevelParentGraphicalObject.MoveAfterThumbnailInsert = True
                NewObject.Move(RootGraphicalEditorItem.GraphicalContext, RelativePosition, 1)
                ' The angle is computed after the move, from the new object and the same
                ' RelativePosition.
                Dim Angle As Integer = RootGraphicalEditorItem.SourceVeltaNoGraphicalObject.GetImpliedAngle(NewObject, RelativePosition)
                NewObject.Angle = Angle
                NewObject.TopLevelParentGraphicalObject.MoveAfterThumbnailInsert = False
                NewObject.JustGotInserted()
            End If

            ' On a plain insert, holding Shift while inserting a work block links it at once
            ' through LinkWithWorkObject(Nothing, True).
            If Not (ForConnection Or ForInsertionOnAxis Or ForCableIndicatorInsertion) AndAlso TypeOf (NewObject) Is VeltaNoWorkBlock AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                CType(NewObject, VeltaNoWorkBlock).LinkWithWorkObject(Nothing, True)
            End If
            If Not (ForConnection Or ForInsertionOnAxis Or ForCableIndicatorInsertion) Then
                CloseGraphicalEditorUserFunctionCall("InsertPendingthumbnail")
                ' An editor item wraps the new object so it can be selected. If the new object is
                ' not valid, the root item is selected instead. Nothing is selected while
                ' ThumbnailLocked is set.
                Dim NewVeltaNoGraphicalEditorItem As New GalveLix.VeltaNoGraphicalEditorItem(NewObject, Me, Nothing)
                If Not ThumbnailLocked Then
                    If NewVeltaNoGraphicalEditorItem.SourceVeltaNoObject IsNot Nothing AndAlso NewVeltaNoGraphicalEditorItem.SourceVeltaNoObject.IsValid Then
                        NewVeltaNoGraphicalEditorItem.Selected = True
                    Else
                        If RootGraphicalEditorItem IsNot Nothing Then
                            RootGraphicalEditorItem.Selected = True
                        End If
                    End If
                End If
            End If

            InsertingThumbnail = False
            ' The tooltip checks run in a fixed order, each against the new object.
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.BlockEditorNoteID, NewObject)
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.ResponsabilityID, NewObject)
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.DrawingID, NewObject)
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.LevelID, NewObject)
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.LocationID, NewObject)
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(ToolTipsIDs.LinkID, NewObject)
            GetView.ParentVeltaNoForm.RefreshSelectedObjects()
            Return NewObject
        Catch ex As Exception
            InsertingThumbnail = False
            ' A plain insert closes the call it opened, which also clears SuspendRefresh; the
            ' other insertions leave that to their caller, as on success.
            If Not (ForConnection Or ForInsertionOnAxis Or ForCableIndicatorInsertion) Then CloseGraphicalEditorUserFunctionCall("InsertPendingthumbnail")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts a link from the selection. Holding Shift makes a simple link: connections and work
    ''' blocks are linked at once to a shared target and no elastic is drawn. Otherwise each
    ''' supported object is added to the form's matching collection and the elastic start is set, so
    ''' the last supported item decides ElasticStartPoint. In the Select Case True, TypeOf on a
    ''' failed TryCast result is False, so the first successful cast decides the case, in the order
    ''' layout instance, connection, graphical block, text object.
    ''' </summary>
    Public Sub StartLinkObjects()
        Dim UserForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm()
        If UserForm Is Nothing Then Exit Sub
        If UserForm.SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        Dim ConnectionToLinkTo As VeltaNoWorkObject = Nothing
        Dim LinkIsSimple As Boolean = My.Computer.Keyboard.ShiftKeyDown
        For Each VeltaNoUIItem As IVeltaNoUIItem In UserForm.SelectedVeltaNoUIItems.InnerList
            Dim VeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, VeltaNoGraphicalEditorItem)
            If VeltaNoGraphicalEditorItem Is Nothing Then Continue For
            Dim SourceVeltaNoConnection As VeltaNoConnection = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoConnection)
            Dim SourceVeltaNoWorkBlock As VeltaNoWorkBlock = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoWorkBlock)
            Dim SourceVeltaNoGraphicalBlock As VeltaNoGraphicalBlock = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalBlock)
            Dim SourceVeltaNoTextObject As VeltaNoTextObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoTextObject)
            Dim SourceVeltaNoLayoutInstance As VeltaNoLayoutInstance = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
            ' Case Else leaves the whole method on the first unsupported item, so the later items
            ' and the closing steps after the loop are skipped.
            Select Case True
                Case TypeOf (SourceVeltaNoLayoutInstance) Is VeltaNoLayoutInstance
                    If UserForm.LayoutInstancesToLink Is Nothing Then UserForm.LayoutInstancesToLink = New VeltaNoDictionary
                    ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, CType(SourceVeltaNoLayoutInstance, VeltaNoGraphicalObject).GetBlockMiddlePoint(VeltaNoGraphicalEditorItem.GraphicalContext))
                    UserForm.LayoutInstancesToLink.Add(SourceVeltaNoLayoutInstance)
                Case TypeOf (SourceVeltaNoConnection) Is VeltaNoConnection
                    If UserForm.GraphicalBlockToLink Is Nothing Then UserForm.GraphicalBlockToLink = New VeltaNoDictionary
                    If SourceVeltaNoConnection IsNot Nothing Then
                        If LinkIsSimple Then
                            ' Each simple-linked connection opens the call, and its associated
                            ' equipotential becomes the target for the work blocks that follow.
                            CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("StartLinkObjects", False)
                            SourceVeltaNoConnection.LinkWithCable(Nothing, True)
                            ConnectionToLinkTo = SourceVeltaNoConnection.AssociatedEquipotential
                        End If
                    End If
                    If Not LinkIsSimple Then
                        ' The connection's own object is added, cast as a graphical block, and the
                        ' elastic starts from that block's middle point.
                        UserForm.GraphicalBlockToLink.Add(SourceVeltaNoGraphicalBlock)
                        ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, CType(SourceVeltaNoGraphicalBlock, VeltaNoGraphicalObject).GetBlockMiddlePoint(VeltaNoGraphicalEditorItem.GraphicalContext))
                    End If
                Case TypeOf (SourceVeltaNoGraphicalBlock) Is VeltaNoGraphicalBlock
                    If UserForm.GraphicalBlockToLink Is Nothing Then UserForm.GraphicalBlockToLink = New VeltaNoDictionary
                    If SourceVeltaNoWorkBlock IsNot Nothing Then
                        If LinkIsSimple Then
                            ' The first work block without a target creates a new cable, and the
                            ' object at the cable's other end becomes the target. Later work
                            ' blocks link straight to that target, so all of them share one link.
                            If ConnectionToLinkTo Is Nothing Then
                                CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("StartLinkObjects", False)
                                Dim NewCable As VeltaNoRelationalLink = SourceVeltaNoWorkBlock.LinkWithWorkObject(Nothing, True)
                                If NewCable IsNot Nothing Then
                                    ConnectionToLinkTo = NewCable.GetLinkedObject(SourceVeltaNoWorkBlock)
                                End If
                            Else
                                SourceVeltaNoWorkBlock.LinkWithWorkObject(ConnectionToLinkTo, True)
                            End If
                        End If
                    End If
                    If Not LinkIsSimple Then
                        UserForm.GraphicalBlockToLink.Add(SourceVeltaNoGraphicalBlock)
                        ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, CType(SourceVeltaNoGraphicalBlock, VeltaNoGraphicalObject).GetBlockMiddlePoint(VeltaNoGraphicalEditorItem.GraphicalContext))
                    End If
                Case TypeOf (SourceVeltaNoTextObject) Is VeltaNoTextObject
                    If UserForm.TextObjectToLink Is Nothing Then UserForm.TextObjectToLink = New VeltaNoDictionary
                    UserForm.TextObjectToLink.Add(SourceVeltaNoTextObject)
                    ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, CType(SourceVeltaNoTextObject, VeltaNoGraphicalObject).DisplayedPosition(Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement))
                Case Else
                    Exit Sub
            End Select
        Next
        ' Once any simple link has produced a target, the call is closed and the form goes idle
        ' without drawing an elastic.
        If ConnectionToLinkTo IsNot Nothing Then
            CloseGraphicalEditorUserFunctionCall("StartLinkObjects")
            GetView.ParentVeltaNoForm.SetToIdle(False)
            Exit Sub
        End If
        ' Without Shift the elastic is drawn until a target click; with Shift and no target found,
        ' the call is closed and the form goes idle.
        If Not LinkIsSimple Then
            DrawElastic = True
        Else
            CloseGraphicalEditorUserFunctionCall("StartLinkObjects")
            GetView.ParentVeltaNoForm.SetToIdle(False, False)
            DrawElastic = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every selected item is a graphical editor item and each object's
    ''' class is a subclass of the first object's class, compared by class name. It returns False
    ''' when there is no editor form or nothing is selected.
    ''' </summary>
    Private Function AreSelectedObjectsLinkWithCompatible() As Boolean
        Dim UserForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If UserForm Is Nothing Then Return False
        If UserForm.SelectedVeltaNoUIItems.Count = 0 Then Return False
        Dim FirstCommonClass As VeltaNoGraphicalObject = Nothing
        For Each VeltaNoUIItem As IVeltaNoUIItem In UserForm.SelectedVeltaNoUIItems.InnerList
            Dim VeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, VeltaNoGraphicalEditorItem)
            If VeltaNoGraphicalEditorItem Is Nothing Then Return False
            Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
            If FirstCommonClass Is Nothing Then
                FirstCommonClass = VeltaNoGraphicalObject
            Else
                If Not VeltaNoGraphicalObject.Class.IsSubClassOf(FirstCommonClass.Class.Name) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sets the elastic start at the displayed position of the form's format painter source object,
    ''' but only for an editor form whose selection is a graphical object. DrawElastic is not set
    ''' here.
    ''' </summary>
    Public Sub StartFormatPainter()
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        If Not GetView.ParentVeltaNoEditorForm.IsSelectedObjectGraphicalObject() Then Exit Sub
        ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, GetView.ParentVeltaNoEditorForm.SourceFormatPainterGraphicalObject.DisplayedPosition(Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement))
    End Sub

    ''' <summary>
    ''' Draws the rubber band while DrawElastic or a connection insertion is pending and the mouse
    ''' is over the display. Select Case True picks the first true case, so DrawElastic wins when
    ''' both flags are set.
    ''' </summary>
    Private Sub DrawElasticIfNeeded(ByVal GraphicalDisplayGraphics As Graphics, ByVal MousePosition As Point)
        If Not DrawElastic And Not ConnectionInsertionPending Then Exit Sub
        If Not MouseOverDisplay Then Exit Sub
        Dim ScaledMousePosition As Point = RootGraphicalEditorItem.GetScaledMousePosition(MousePosition)
        Select Case True
            Case DrawElastic
                RootGraphicalEditorItem.DrawElastic(GraphicalDisplayGraphics, ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint, ScaledMousePosition)
            Case ConnectionInsertionPending
                RootGraphicalEditorItem.DrawConnectionInsertionElastic(GraphicalDisplayGraphics, ScaledMousePosition)
        End Select
    End Sub

    ''' <summary>
    ''' Builds the start and end points of each phase line of a multi-phase connection. At least
    ''' three insertion points must exist; the fourth comes from the list or else from
    ''' InvertedMousePosition. The Y values of stored points are flipped to Height - Y. The result
    ''' alternates a point on the first line with a point on the second, ConnectionMultiPhaseNumber
    ''' pairs in all, and is empty when that number is 0.
    ''' </summary>
    Private Function GetFinalMultiPhaseCoordinates(Optional ByVal InvertedMousePosition As Point = Nothing) As List(Of Point)
        Dim CoordinatesToReturn As New List(Of Point)
        Dim Coordinate1 As Point = New Point(ConnectionInsertionPoints(0).X, Height - ConnectionInsertionPoints(0).Y)
        Dim Coordinate2 As Point = New Point(ConnectionInsertionPoints(1).X, Height - ConnectionInsertionPoints(1).Y)
        Dim Coordinate3 As Point = New Point(ConnectionInsertionPoints(2).X, Height - ConnectionInsertionPoints(2).Y)
        Dim Coordinate4 As Point
        If ConnectionInsertionPoints.Count = 4 Then
            Coordinate4 = New Point(ConnectionInsertionPoints(3).X, Height - ConnectionInsertionPoints(3).Y)
        Else
            Coordinate4 = InvertedMousePosition
        End If
        Dim BusNumberLessOne As Integer = ConnectionMultiPhaseNumber - 1
        ' The spacing is the environment's MultiPhaseSpacing plus the temporary
        ' TempDeltaMultiPhaseSpacing.
        Dim DeltaValue As Integer = MainVeltaNoGraphicalElement.Environment(True).MultiPhaseSpacing + TempDeltaMultiPhaseSpacing
        ' Coordinate 1  ----<>-----> Coordinate 2
        Dim Vec1 As Point = New Point(Coordinate2.X - Coordinate1.X, Coordinate2.Y - Coordinate1.Y)
        Dim TempPoint1 As Point = New Point(Coordinate1.X, Coordinate1.Y)
        Dim DeltaVec1 As Point
        ' DeltaVec1 starts as the zero Point, so Offset leaves it equal to Vec1 scaled by
        ' DeltaValue. Example: after flipping, Coordinate1 (0, 0), Coordinate2 (0, 1) and
        ' DeltaValue 5 give steps of (0, 5), so three phases start at (0, 0), (0, 5) and (0, 10).
        DeltaVec1.Offset(Vec1.X * DeltaValue, Vec1.Y * DeltaValue)
        ' Coordinate 3  -----<>----> Coordinate 4
        Dim Vec2 As Point = New Point(Coordinate4.X - Coordinate3.X, Coordinate4.Y - Coordinate3.Y)
        Dim TempPoint2 As Point = New Point(Coordinate3.X, Coordinate3.Y)
        Dim DeltaVec2 As Point
        DeltaVec2.Offset(Vec2.X * DeltaValue, Vec2.Y * DeltaValue)
        For I As Integer = 0 To BusNumberLessOne
            ' Point is a structure, so the stored entries keep their values when Offset moves
            ' TempPoint1 and TempPoint2 afterwards.
            CoordinatesToReturn.Add(TempPoint1)
            CoordinatesToReturn.Add(TempPoint2)
            TempPoint1.Offset(DeltaVec1)
            TempPoint2.Offset(DeltaVec2)
        Next
        Return CoordinatesToReturn
    End Function

    ''' <summary>
    ''' Completes a layout-instance link on click. A target that is not a layout instance only
    ''' repaints and keeps the collected instances. Otherwise the collected instances are added
    ''' under the clicked instance together with the root's layout block, and nothing happens
    ''' without a collection or a layout block.
    ''' </summary>
    Private Sub LinkLayoutInstancesTogether(ByVal ClickedObject As IVeltaNoUIItem)
        Dim VeltaNoLayoutInstance As VeltaNoLayoutInstance = TryCast(ClickedObject.SourceVeltaNoObject, VeltaNoLayoutInstance)
        If VeltaNoLayoutInstance Is Nothing Then
            Invalidate()
            Exit Sub
        End If
        If GetView.ParentVeltaNoEditorForm.LayoutInstancesToLink Is Nothing Then Exit Sub
        Dim ParentLayoutBlock As VeltaNoLayoutBlock = RootGraphicalEditorItem.SourceLayoutBlock
        If ParentLayoutBlock Is Nothing Then Exit Sub
        CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("LinkLayoutInstancedTogether")
        VeltaNoLayoutInstance.AddAsSubInstance(ParentLayoutBlock, GetView.ParentVeltaNoEditorForm.LayoutInstancesToLink)
        CloseGraphicalEditorUserFunctionCall("LinkLayoutInstancedTogether")
    End Sub

    ''' <summary>
    ''' Links each collected graphical block to the clicked block, then makes the last one in the
    ''' list the active UI's navigation object. With an empty list that object becomes Nothing.
    ''' </summary>
    Private Sub LinkWorkObjects(ByVal ClickedObject As IVeltaNoUIItem)
        Dim VeltaNoGraphicalBlock As VeltaNoGraphicalBlock = TryCast(ClickedObject.SourceVeltaNoObject, VeltaNoGraphicalBlock)
        If VeltaNoGraphicalBlock Is Nothing Then
            Invalidate()
            Exit Sub
        End If
        If GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink Is Nothing Then Exit Sub
        CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("LinkWorkObjects")
        Dim LinkedGraphicalBlock As VeltaNoGraphicalBlock = Nothing
        ' The collection is filled by StartLinkObjects when Shift is not held.
        For Each VeltaNoGraphicalBlock2 As VeltaNoGraphicalBlock In GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink.List
            VeltaNoGraphicalBlock2.LinkWithGraphicalBlock(VeltaNoGraphicalBlock)
            LinkedGraphicalBlock = VeltaNoGraphicalBlock2
        Next
        VeltaNoGlobalStuff.Session.ActiveUI.SourceNavigationObject = LinkedGraphicalBlock
        CloseGraphicalEditorUserFunctionCall("LinkWorkObjects")
    End Sub

    ''' <summary>
    ''' Adds each collected text object as a sub-object of the clicked graphical block, relative to
    ''' the root element, then returns the form to idle. A click on anything else only repaints.
    ''' </summary>
    Private Sub LinkTextObjectToGraphicalBlock(ByVal ClickedObject As IVeltaNoUIItem)
        Dim VeltaNoGraphicalBlock As VeltaNoGraphicalBlock = TryCast(ClickedObject.SourceVeltaNoObject, VeltaNoGraphicalBlock)
        If VeltaNoGraphicalBlock Is Nothing Then
            Invalidate()
            Exit Sub
        End If
        If GetView.ParentVeltaNoEditorForm.TextObjectToLink Is Nothing Then Exit Sub
        CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("StartLinkObjects")
        For Each VeltaNoTextObject As VeltaNoTextObject In GetView.ParentVeltaNoEditorForm.TextObjectToLink.List
            VeltaNoGraphicalBlock.AddSubObject(VeltaNoTextObject, Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement)
        Next
        CloseGraphicalEditorUserFunctionCall("LinkTextObjects")
        GetView.ParentVeltaNoEditorForm.SetToIdle()
    End Sub

    ''' <summary>
    ''' Adds a connection point at the mouse on the first selected item, which must be a graphical
    ''' editor item whose source object carries connection points. The mouse is scaled into that
    ''' item's own coordinates, not the root's.
    ''' </summary>
    Public Sub AddConnectionPointToWorkBlock()
        Dim UserForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If UserForm Is Nothing Then Exit Sub
        If UserForm.SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        If Not UserForm.CanAddConnectionPointsOnSelectedGraphicalObject() Then Exit Sub
        Dim VeltaNoUIItemWithConnectionPoint As VeltaNoGraphicalEditorItem
        VeltaNoUIItemWithConnectionPoint = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)
        If VeltaNoUIItemWithConnectionPoint Is Nothing Then Exit Sub
        Dim SourceConnectionPointCarrier As IVeltaNoConnectionPointCarrier = TryCast(VeltaNoUIItemWithConnectionPoint.SourceVeltaNoObject, IVeltaNoConnectionPointCarrier)
        If SourceConnectionPointCarrier Is Nothing Then Exit Sub
        ' UserActionInProcess is set before the call opens, and this method leaves it set.
        GetView.ParentVeltaNoUI.UserActionInProcess = True
        CType(VeltaNoGlobalStuff.Session, VeltaNoSession).InitialiseUserFunctionCall("AddConnectionPointToWorkBlock", False)
        Dim ScaledVeltaNoUIItemMousePosition As Point = VeltaNoUIItemWithConnectionPoint.GetScaledMousePosition(CurrentMousePosition)
        SourceConnectionPointCarrier.AddConnectionPoint(ScaledVeltaNoUIItemMousePosition)
        CloseGraphicalEditorUserFunctionCall("AddConnectionPointToWorkBlock")
    End Sub

End Class
