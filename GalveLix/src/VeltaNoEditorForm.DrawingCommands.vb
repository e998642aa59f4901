' Editor commands that act on the current selection: the single-selection getters, inserting
' layouts, list blocks and terminal-strip headers onto sheets, adding connection point groups,
' creating texts from templates, and flipping, rotating and grid snapping. Most commands read
' SelectedVeltaNoUIItems, so the selection must be set before they run. Insert commands share a
' sequence: pick a sheet through ShowExplorer, open its view with OpenView, set the editor to
' idle, put the source object on the clipboard, then select the root item and call
' InitialiseGraphicalDisplayPaste. Commands that open a user function call close it again on their
' exit paths, or through the graphical display when there is an active view.
Imports InputDialogLibrary
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Drawing.Imaging
Imports ElviNo.VeltaNoRibbonItem


Partial Public Class VeltaNoEditorForm : Inherits VeltaNoForm
    Implements VeltaNoInterfaces.IVeltaNoMainEditor

    ''' <summary>
    ''' Returns the selected work object only when exactly one item is selected and its source
    ''' object is a VeltaNoWorkObject; otherwise it returns Nothing. Any exception, such as an empty
    ''' inner list, also gives Nothing, so callers only need to test for Nothing.
    ''' </summary>
    Public Function GetSelectedWorkObject() As ElviNo.VeltaNoWorkObject
        Try
            'Only a single selection is considered
            If Not SelectedVeltaNoUIItems.Count = 1 Then Return Nothing

            Dim TmpWorkObject As ElviNo.VeltaNoWorkObject = TryCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)
            If Not IsNothing(TmpWorkObject) Then Return TmpWorkObject
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like GetSelectedWorkObject but casts the single selected source object to
    ''' VeltaNoWorkBlock. A selection of zero or several items, a failed cast, or any exception all
    ''' give Nothing.
    ''' </summary>
    Public Function GetSelectedWorkBlock() As ElviNo.VeltaNoWorkBlock
        Try
            'Only a single selection is considered
            If Not SelectedVeltaNoUIItems.Count = 1 Then Return Nothing

            Dim TmpWorkBlock As ElviNo.VeltaNoWorkBlock = TryCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoWorkBlock)
            If Not IsNothing(TmpWorkBlock) Then Return TmpWorkBlock
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the two getters above, this requires the single selected item to be a
    ''' VeltaNoThumbnailViewerItem. A grouping selected through any other kind of UI item gives
    ''' Nothing. There is no exception handler here.
    ''' </summary>
    Public Function GetSelectedGraphicalGrouping() As ElviNo.VeltaNoGraphicalGrouping
        'Only a single selection is considered
        If Not SelectedVeltaNoUIItems.Count = 1 Then
            Return Nothing
        Else
            Dim TmpThumbnailViewerItem As VeltaNoThumbnailViewerItem = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoThumbnailViewerItem)
            If TmpThumbnailViewerItem Is Nothing Then
                Return Nothing
            Else
                Dim TmpGraphicalGrouping As ElviNo.VeltaNoGraphicalGrouping = TryCast(TmpThumbnailViewerItem.SourceVeltaNoObject, ElviNo.VeltaNoGraphicalGrouping)
                If Not IsNothing(TmpGraphicalGrouping) Then
                    Return TmpGraphicalGrouping
                Else
                    Return Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Works out which layout block the selection refers to, then the sheet view that holds it, and
    ''' fills ElementsToLayout with the layout blocks to place. ForPinOutBlock chooses between a
    ''' work object's pin-out layout and its ordinary layout.
    ''' </summary>
    Private Sub InsertLayoutRepresentation(Optional ForPinOutBlock As Boolean = False)
        Dim SourceLayoutBlock As ElviNo.VeltaNoLayoutBlock = Nothing
        If IsNothing(SourceLayoutBlock) Then

            'Get the work block concerned
            Dim TmpWorkBlock As ElviNo.VeltaNoWorkBlock
            TmpWorkBlock = Me.GetSelectedWorkBlock

            'Get the work object concerned
            Dim TmpWorkObject As ElviNo.VeltaNoWorkObject
            TmpWorkObject = Me.GetSelectedWorkObject

            'Get the layout 
            Dim TmpLayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(TmpWorkObject, ElviNo.VeltaNoLayoutBlock)

            'Get the layout representation
            Dim TmpLayoutRepresentation As ElviNo.VeltaNoLayoutRepresentation = TryCast(TmpWorkObject, ElviNo.VeltaNoLayoutRepresentation)

            'First find represented work object
            Dim WorkObjectToLayout As ElviNo.VeltaNoWorkObject = Nothing
            ' Select Case True runs only the first case whose condition is true. For example, if a
            ' work block whose represented object has layouts is selected, the layout-block and
            ' representation cases are never tested.
            Select Case True

                'If tmp work block having at least one layout
                Case Not IsNothing(TmpWorkBlock) AndAlso TmpWorkBlock.RepresentedWorkObject.ChildrenLayouts.Count > 0
                    WorkObjectToLayout = TmpWorkBlock.RepresentedWorkObject

                    'If tmp work object having at least one layout
                Case Not IsNothing(TmpWorkObject) AndAlso TmpWorkObject.ChildrenLayouts.Count > 0
                    WorkObjectToLayout = TmpWorkObject

                    'If layout block
                Case Not IsNothing(TmpLayoutBlock) AndAlso Not IsNothing(TmpLayoutBlock.ParentWorkObject)
                    WorkObjectToLayout = TmpLayoutBlock.ParentWorkObject

                ' For a selected layout representation, the work object comes from the parent of
                ' the layout it represents. Each link in that chain is checked for Nothing first.
                Case Not IsNothing(TmpLayoutRepresentation) AndAlso Not IsNothing(TmpLayoutRepresentation.RepresentationOf) AndAlso Not IsNothing(TmpLayoutRepresentation.RepresentationOf.ParentWorkObject)
                    WorkObjectToLayout = TmpLayoutRepresentation.RepresentationOf.ParentWorkObject
            End Select

            'Analyse the represented work object
            If Not IsNothing(WorkObjectToLayout) Then

                'If the user has already selected the represnted work object
                If Not IsNothing(TmpLayoutBlock) Then
                    ' A layout block that is itself selected takes priority over searching the
                    ' work object's child layouts.
                    SourceLayoutBlock = TmpLayoutBlock
                Else

                    'If the tmp work object has a layout for pin out block
                    For Each TmpChildLayoutBlock As ElviNo.VeltaNoLayoutBlock In WorkObjectToLayout.ChildrenLayouts.List
                        ' The loop has no Exit For, so when several child layouts have the same
                        ' PinOutBlock value, the last one in the list is kept.
                        If TmpChildLayoutBlock.PinOutBlock = ForPinOutBlock Then
                            SourceLayoutBlock = TmpChildLayoutBlock
                        End If
                    Next
                End If
            End If

            'Look for a selected layout representation
            If IsNothing(SourceLayoutBlock) AndAlso SelectedVeltaNoUIItems.Count > 0 Then

                'Find a representation in the selected items and insert it
                Dim tmpLayoutInstance = TryCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject.CorrespondingExplorableObject, VeltaNoLayoutInstance)
                ' This is a fallback when nothing was found yet. The first selected item's
                ' explorable object is read either as a layout instance, in which case the block
                ' it instantiates is used, or directly as a layout block.
                If Not IsNothing(tmpLayoutInstance) Then
                    SourceLayoutBlock = tmpLayoutInstance.InstanceOf
                Else

                    'Find a representation in the selected items and insert it
                    SourceLayoutBlock = TryCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject.CorrespondingExplorableObject, VeltaNoLayoutBlock)

                End If
            End If

            ' A layout block that has no root work object stops the command here. The active
            ' view's main layout block is not used in that case.
            If Not IsNothing(SourceLayoutBlock) AndAlso IsNothing(SourceLayoutBlock.RootWorkObject) Then Exit Sub
        End If
        ' When nothing in the selection points to a layout, the main layout block of the active
        ' view is used, if there is an active view.
        If IsNothing(SourceLayoutBlock) Then
            If Not IsNothing(MainEditorContainer.ViewTray.ActiveView) Then
                SourceLayoutBlock = MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.MainLayoutBlock
            End If
        End If
        If IsNothing(SourceLayoutBlock) Then Exit Sub
        Dim DestinationView As VeltaNoView
        ' GetOrOpenActiveSheetView returns the sheet view for the layout block. If it is not a
        ' VeltaNoView, nothing is queued for layout.
        DestinationView = TryCast(GetOrOpenActiveSheetView(SourceLayoutBlock), VeltaNoView)
        If IsNothing(DestinationView) Then Exit Sub
        VeltaNoGlobalStuff.Session.SuspendRefresh = False


        'Reinitialise the layout system
        ElementsToLayout = New VeltaNoDictionary
        ' ElementsToLayout is recreated on each call. Only the selected items whose source object
        ' is a layout block are added.
        For Each TmpSelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim TmpSelectedLayoutBlock = TryCast(TmpSelectedVeltaNoUIItem.SourceVeltaNoObject, VeltaNoLayoutBlock)
            If Not IsNothing(TmpSelectedLayoutBlock) Then
                ElementsToLayout.Add(TmpSelectedLayoutBlock, "")
            End If
        Next

        'If no selected item
        If ElementsToLayout.Count = 0 AndAlso Not IsNothing(SourceLayoutBlock) Then
            ' When the selection holds no layout blocks, the resolved source layout block alone is
            ' laid out.
            ElementsToLayout.Add(SourceLayoutBlock, "")
        End If

    End Sub

    ''' <summary>
    ''' Inserts the list block for a grid query onto a sheet the user picks. The query comes from
    ''' the argument or, if that is Nothing, from the list view currently shown.
    ''' </summary>
    Private Sub InsertListBlock(Optional CurrentGridRowExecutedQuery As VeltaNoGridRowExecutedQuery = Nothing)
        ' Without a default list block in the current library there is nothing to insert, so the
        ' command ends before any dialog is shown.
        If IsNothing(MainEditorContainer.LibraryEditor.CurrentLibrary.DefaultListBlock) Then Exit Sub

        'Get currently shown grid query
        Dim GridRowExecutedQuery = CurrentGridRowExecutedQuery
        If IsNothing(GridRowExecutedQuery) Then
            GridRowExecutedQuery = Me.GetShownListView()
        End If
        If IsNothing(GridRowExecutedQuery) Then Exit Sub

        'Get currently default sheet query
        Dim SheetsQuery As VeltaNoExplorerQuery = Nothing
        ' The sheet picker needs the root work object's "Sheets" explorer query. ContainsKey is
        ' tested first so that a root without that query ends the command quietly.
        If GridRowExecutedQuery.ParentRow.SourceVeltaNoObject.RootWorkObject.ExplorerQueries(Nothing).ContainsKey("Sheets") Then
            SheetsQuery = GridRowExecutedQuery.ParentRow.SourceVeltaNoObject.RootWorkObject.ExplorerQueries(Nothing)("Sheets")
        Else
            Exit Sub
        End If

        'If found open a sheet view
        VeltaNoGlobalStuff.Session.ListViewBeingInserted = GridRowExecutedQuery
        ' ListViewBeingInserted is set before the explorer opens, so session code can tell a list
        ' view insertion is under way while the user picks.
        Dim ExplorerResult = ShowExplorer(GridRowExecutedQuery.ParentRow.SourceVeltaNoObject.RootWorkObject, VeltaNoViewSetups.SelectObjects, TreeViewSetups.Hierarchy, "", SheetsQuery, True, "", False, False, False, False)
        If ExplorerResult Is Nothing OrElse ExplorerResult.Count = 0 Then Exit Sub
        Dim TmpSheet = TryCast(ExplorerResult(0), VeltaNoSheet)
        Dim TmpGraphicalGrouping = TryCast(ExplorerResult(0), VeltaNoGraphicalGrouping)
        ' The user may pick a sheet or a graphical grouping. Any other result ends the command.
        ' Either kind is then opened as a view through its VeltaNoGraphicalObject form.
        If IsNothing(TmpSheet) AndAlso IsNothing(TmpGraphicalGrouping) Then Exit Sub
        Dim TmpGraphicalElement As VeltaNoGraphicalObject = TryCast(ExplorerResult(0), VeltaNoGraphicalObject)
        Dim TmpSheetView As VeltaNoView
        VeltaNoGlobalStuff.Session.SuspendRefresh = False
        TmpSheetView = CType(Me.OpenView(TmpGraphicalElement), VeltaNoView)

        If Not IsNothing(TmpSheetView) Then
            ' SetToIdle comes before the cut and paste steps. The tab is activated without further
            ' arguments so that the paste goes into the newly opened sheet.
            Me.SetToIdle(True, True)
            Dim ListBlock As VeltaNoListBlock = GridRowExecutedQuery.GetCorrespondingListBlock
            TmpSheetView.ParentViewTab.Activate(False)
            ListBlock.Cut(False, False, True)

            ' The session state is set again right before the paste: the list view is the thing
            ' being inserted and no instant view is. The root item is then selected so the paste
            ' lands at the top level of the sheet.
            VeltaNoGlobalStuff.Session.ListViewBeingInserted = GridRowExecutedQuery
            VeltaNoGlobalStuff.Session.InstantViewBeingInserted = Nothing
            MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.Selected = True
            MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.InitialiseGraphicalDisplayPaste()
        End If
    End Sub

    ''' <summary>
    ''' Places the library's default terminal-strip header on a sheet the user picks. The strip
    ''' comes from the shown terminal strip first, then from the selected one.
    ''' </summary>
    Private Sub InsertTerminalStripLayout()
        If IsNothing(MainEditorContainer.LibraryEditor.CurrentLibrary.DefaultTerminalStripHeader) Then Exit Sub
        Dim CurrentTerminalStrip As VeltaNoTerminalStrip = Me.GetShownTerminalStrip
        If IsNothing(CurrentTerminalStrip) Then CurrentTerminalStrip = Me.GetSelectedTerminalStrip
        If IsNothing(CurrentTerminalStrip) Then Exit Sub
        If IsNothing(CurrentTerminalStrip.RootWorkObject) Then Exit Sub

        Dim SheetsQuery As VeltaNoExplorerQuery = Nothing
        ' There is no ContainsKey test here, unlike InsertListBlock, so this line relies on the
        ' root work object having a "Sheets" query.
        SheetsQuery = CurrentTerminalStrip.RootWorkObject.ExplorerQueries(Nothing)("Sheets")

        Dim ExplorerResult = ShowExplorer(CurrentTerminalStrip.RootObject, VeltaNoViewSetups.SelectObjects, TreeViewSetups.Hierarchy, "", SheetsQuery, True, "", False, False, False, False)
        If ExplorerResult Is Nothing OrElse ExplorerResult.Count = 0 Then Exit Sub

        Dim TmpSheet = TryCast(ExplorerResult(0), VeltaNoSheet)
        ' Only a VeltaNoSheet is accepted here. A graphical grouping, which InsertListBlock
        ' accepts, ends the command.
        If IsNothing(TmpSheet) Then Exit Sub
        Dim TmpSheetView As VeltaNoView
        VeltaNoGlobalStuff.Session.SuspendRefresh = False
        TmpSheetView = CType(Me.OpenView(TmpSheet), VeltaNoView)
        If Not IsNothing(TmpSheetView) Then
            Me.SetToIdle(True, True)

            ' TerminalStripBeingLayedOut is set before the header is copied and pasted, so the
            ' paste can tell which strip the header belongs to.
            CurrentTerminalStrip.RootWorkObject.TerminalStripBeingLayedOut = CurrentTerminalStrip
            MainEditorContainer.LibraryEditor.CurrentLibrary.DefaultTerminalStripHeader.Copy(False, False)

            MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.Selected = True
            MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.InitialiseGraphicalDisplayPaste()

        End If
    End Sub

    ''' <summary>
    ''' Adds a connection point group, of a class the user picks, to every selected work block,
    ''' along with its default connection points. The user function call opened here is closed on
    ''' each of the four exit paths.
    ''' </summary>
    Private Sub AddConnectionPointGroupToWorkBlock()
        Me.InitialiseUserFunctionCall("AddConnectionPointGroupToWorkBlock", True)
        ' The check applies to the selection as a whole. In the loop below, selected items that
        ' are not work blocks are skipped without any message.
        If Not IsSelectedObjectWorkBlock() Then
            Me.CloseUserFunctionCall("AddConnectionPointGroupToWorkBlock", False)
            Exit Sub
        End If

        ' The dialog lists the subclasses of "Connection point group" from the environment. The
        ' first returned class must be a VeltaNoClass, and its name is the type of the new group.
        Dim TmpClass As VeltaNoClass = VeltaNoGlobalStuff.Session.Environment(True).GetClassByName("Connection point group")
        Dim SheetsQuery As VeltaNoExplorerQuery = TmpClass.ExplorerQueries(Nothing)("SubClassList")
        Dim ExplorerResult = ShowExplorer(TmpClass, VeltaNoViewSetups.CreateObjects, TreeViewSetups.Hierarchy, "", SheetsQuery, True, "", False, False, False, False)
        If ExplorerResult Is Nothing OrElse ExplorerResult.Count = 0 Then
            Me.CloseUserFunctionCall("AddConnectionPointGroupToWorkBlock", False)
            Exit Sub
        End If

        Dim TmpClass1 = TryCast(ExplorerResult(0), VeltaNoClass)
        If IsNothing(TmpClass1) Then
            Me.CloseUserFunctionCall("AddConnectionPointGroupToWorkBlock", False)
            Exit Sub
        End If

        For Each TmpSelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim TmpWorkBlock As VeltaNoWorkBlock
            TmpWorkBlock = TryCast(TmpSelectedVeltaNoUIItem.SourceVeltaNoObject, VeltaNoWorkBlock)

            If Not IsNothing(TmpWorkBlock) Then
                ' The new points are placed relative to the lowest connection point already on the
                ' block, so they do not overlap points that exist.
                Dim TmpYPos As Integer = TmpWorkBlock.GetMostBottomConnectionPointPosition

                'Create a new connection point group with the given type
                Dim TmpConnectionPointGroup As New VeltaNoConnectionPointGroup(TmpWorkBlock, TmpClass1.Name, False, False, False)

                'Create a default connection point in the connection point group (that simplify the life of the client power)
                For TmpCount = 1 To TmpConnectionPointGroup.DefaultConnectionPointNumber
                    ' Points run left to right one grid step apart, one grid step below TmpYPos in
                    ' the Y value. With GridStep 10, TmpYPos 100 and DefaultConnectionPointNumber
                    ' 3, they go to (0,90), (10,90) and (20,90).
                    Dim TmpConnectionPoint As New VeltaNoConnectionPoint(TmpWorkBlock, (TmpCount - 1) * VeltaNoGlobalStuff.Session.Environment(True).GridStep, TmpYPos - VeltaNoGlobalStuff.Session.Environment(True).GridStep, False, False, False, True)

                    'Link the connection point to the connection point group
                    TmpConnectionPoint.LinkWith(TmpConnectionPointGroup, "GroupedIn", Nothing, True)

                Next
            End If
        Next

        Me.CloseUserFunctionCall("AddConnectionPointGroupToWorkBlock", False)

    End Sub

    ''' <summary>
    ''' Creates a text for the first selected graphical element from the first property-query text
    ''' template among all of its class's text templates, then stops. The user function call is
    ''' opened and closed around that single creation only.
    ''' </summary>
    Private Sub ShowSpecificProperty()
        Dim TmpGraphicalElement As VeltaNoGraphicalElement
        ' Only the first selected item is used. If it is not a graphical element, the cast gives
        ' Nothing.
        TmpGraphicalElement = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoGraphicalElement)

        'Retrieve the texts matching the text templates
        Dim TmpTexts As VeltaNoDictionary = TmpGraphicalElement.Class.GetAllTextTemplates(Nothing)
        If TmpTexts.Count = 0 Then Exit Sub

        'Check if there is an existing text template can compute its pin name
        Dim TmpTextTemplate As VeltaNoTextTemplate
        For Each TmpTextTemplate In TmpTexts.List
            Dim TmpPresentationTextTemplate = TryCast(TmpTextTemplate, VeltaNoPropertyQuerytextTemplate)

            'If there is pin name get its name
            If Not IsNothing(TmpPresentationTextTemplate) Then

                'Indicate we are working on an object
                Me.InitialiseUserFunctionCall(cstCreateTextFromTemplate, False)
                'Read the pin name
                TmpPresentationTextTemplate.GetTextObject(TmpGraphicalElement)
                Me.CloseUserFunctionCall(cstCreateTextFromTemplate, False)
                Exit Sub
            End If

        Next
    End Sub

    ''' <summary>
    ''' Lets the user pick text templates from the class's "Text templates" query and creates one
    ''' text object per picked template for the first selected graphical element. This method closes
    ''' the cstCreateTextFromTemplate user function call on both exit paths.
    ''' </summary>
    Private Sub CreateTextFromTemplate()
        Dim TmpGraphicalElement As VeltaNoGraphicalElement
        TmpGraphicalElement = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoGraphicalElement)

        'Look for the "Text templates" query of the class
        Dim TmpQuery = VeltaNoGlobalStuff.Session.Environment(True).GetNativeQueryForObjet(CType(TmpGraphicalElement.Class, VeltaNoObject), Nothing)("Text templates")
        Dim ExplorerResult = ShowExplorer(TmpGraphicalElement.Class, VeltaNoViewSetups.SelectObjects, TreeViewSetups.Hierarchy, "", TmpQuery, True, "", False, False, False, False)
        If ExplorerResult Is Nothing OrElse ExplorerResult.Count = 0 Then
            Me.CloseUserFunctionCall(cstCreateTextFromTemplate, False)
            Exit Sub
        End If

        'Create the text of each selected text template
        Dim TmpTextTemplate As VeltaNoTextTemplate
        ' Picked items that are not text templates are skipped, so a mixed selection still creates
        ' the texts that can be made.
        For Each TmpObject In ExplorerResult
            TmpTextTemplate = TryCast(TmpObject, VeltaNoTextTemplate)
            If Not IsNothing(TmpTextTemplate) Then
                TmpTextTemplate.GetTextObject(TmpGraphicalElement)
            End If

        Next

        Me.CloseUserFunctionCall(cstCreateTextFromTemplate, False)
    End Sub

    ''' <summary>
    ''' Delegates to the graphical display of the active view. The TryCast result is used without a
    ''' Nothing test.
    ''' </summary>
    Private Sub CreateGraphicalGrouping()
        'Get active view and call the active view 
        Dim tmpActiveView As VeltaNoView
        tmpActiveView = TryCast(Me.ActiveView, VeltaNoView)
        tmpActiveView.GraphicalDisplay.CreateSubSchematic()
    End Sub

    ''' <summary>
    ''' Same delegation as CreateGraphicalGrouping, for a graphical block.
    ''' </summary>
    Private Sub CreateGraphicalBlock()
        'Get active view and call the active view 
        Dim tmpActiveView As VeltaNoView
        tmpActiveView = TryCast(Me.ActiveView, VeltaNoView)
        tmpActiveView.GraphicalDisplay.CreateGraphicalBlock()
    End Sub

    ''' <summary>
    ''' Same delegation as CreateGraphicalGrouping, for a title block.
    ''' </summary>
    Private Sub CreateTitleBlock()
        'Get active view and call the active view 
        Dim tmpActiveView As VeltaNoView
        tmpActiveView = TryCast(Me.ActiveView, VeltaNoView)
        tmpActiveView.GraphicalDisplay.CreateTitleBlock()
    End Sub

    ''' <summary>
    ''' Asks for an image file until the user picks a valid image or cancels. A valid choice is
    ''' copied into the environment's images folder, and its full path is left in
    ''' VeltaNoImageObject.LastSelectedImageFilePath for the insertion step that follows.
    ''' </summary>
    Private Sub SetImageFileToInsert()

        Try
            Do
                'Clear the last selected file
                VeltaNoImageObject.LastSelectedImageFilePath = ""
                Dim tmpFileName As String = VeltaNoGlobalStuff.Session.ActiveUI.ShowOpenFileDialog(VeltaNoGlobalStuff.Session.Environment(True).ImagesPath, "", "")
                If Not IsNothing(tmpFileName) AndAlso tmpFileName.Trim <> "" Then

                    'Choose file must be in a imagesfolder test if there is no image file define or if an existing define image is removed
                    VeltaNoImageObject.LastSelectedImageFilePath = VeltaNoGlobalStuff.Session.Environment(True).ImagesPath & VeltaNoGlobalStuff.Session.Environment(True).CopyImageFileToEnvironment(tmpFileName)
                End If

                Select Case True
                    ' An empty path means the dialog was cancelled, so idle functions are reset
                    ' and the loop ends.
                    Case IsNothing(VeltaNoImageObject.LastSelectedImageFilePath) OrElse VeltaNoImageObject.LastSelectedImageFilePath.Trim = ""
                        Me.ResetIdleFunctions()
                        Exit Do

                        'The source file is not an image file
                    Case Not VeltaNoImageObject.IsImageFile(VeltaNoImageObject.LastSelectedImageFilePath)
                        ' A file that is not an image shows a warning, and the loop opens the
                        ' dialog again.
                        VeltaNoGlobalStuff.Session.ActiveUI.ShowMessage("You must select an image file.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Case Else
                        Exit Sub
                End Select

            Loop
        Catch ex As Exception
            ' Any exception cancels the pending insertion in the same way as a cancelled dialog.
            Me.ResetIdleFunctions()
        End Try

    End Sub

    ''' <summary>
    ''' Flips every selected item around the root element. When more than one item is selected, they
    ''' share one bounding rectangle as the flip reference. With a single item, a default empty
    ''' Rectangle is passed instead.
    ''' </summary>
    Private Sub Flip(ByVal FlipOrientation As VeltaNoGraphicalElement.FlipOrientations)
        If Not CheckForRotateOrFlip() Then Exit Sub

        'Get the displayed area of the selected object
        Dim SelectionDisplayedArea As Rectangle
        ' If any selected item is not a graphical element, GetGlobalSelectedObjectsDisplayedArea
        ' returns False and nothing is flipped.
        If SelectedVeltaNoUIItems.Count > 1 Then
            If Not GetGlobalSelectedObjectsDisplayedArea(SelectionDisplayedArea) Then Exit Sub
        End If

        Dim TmpView As VeltaNoView = TryCast(Me.ActiveView, VeltaNoView)
        For Each TmpSelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList()
            Dim TmpSelectedGraphicalEditorItem As VeltaNoGraphicalEditorItem
            TmpSelectedGraphicalEditorItem = CType(TmpSelectedVeltaNoUIItem, VeltaNoGraphicalEditorItem)
            'Flip the item
            TmpSelectedGraphicalEditorItem.SourceVeltaNoGraphicalElement.Flip(TmpView.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, FlipOrientation, SelectionDisplayedArea)
        Next

        'Reset all cached values
        TmpView.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.ResetCashedValues(True, Nothing)

        If TmpView IsNot Nothing Then
            TmpView.GraphicalDisplay.CloseGraphicalEditorUserFunctionCall("Flip")
        Else
            Me.CloseUserFunctionCall("Flip", False)
        End If
    End Sub

    ''' <summary>
    ''' Computes, in ReferencedDisplayedArea, the union of the transformed bounding boxes of the
    ''' selected graphical elements. It returns False if any selected item is not a graphical
    ''' element. Text objects and background objects are left out of the union.
    ''' </summary>
    Private Function GetGlobalSelectedObjectsDisplayedArea(ByRef ReferencedDisplayedArea As Rectangle) As Boolean
        Dim TmpDictionary As New VeltaNoDictionary

        For Each TmpSelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList()
            Dim TmpSelectedGraphicalElement As VeltaNoGraphicalElement
            TmpSelectedGraphicalElement = TryCast(TmpSelectedVeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalElement)
            If Not IsNothing(TmpSelectedGraphicalElement) Then
                TmpDictionary.Add(TmpSelectedGraphicalElement, "")
            Else
                Return False
            End If
        Next

        Dim XMin As Integer
        Dim XMax As Integer
        Dim YMin As Integer
        Dim YMax As Integer
        ' FirstCoordinate makes the first included box set all four limits, whatever value the
        ' variables held before.
        Dim FirstCoordinate As Boolean = False
        For Each TmpVeltaNoObject As VeltaNoGraphicalObject In TmpDictionary.List
            Dim TmpVeltaNoTextObject = TryCast(TmpVeltaNoObject, VeltaNoTextObject)
            If IsNothing(TmpVeltaNoTextObject) AndAlso Not TmpVeltaNoObject.IsBackgroundObject Then

                'Get context
                Dim tmpContext As VeltaNoDictionary
                tmpContext = TmpVeltaNoObject.GetNaturalGraphicalContext(TmpVeltaNoObject.TopLevelParentGraphicalElement, Nothing)
                Dim tmpPosition As Point
                tmpPosition = TmpVeltaNoObject.GetContextPosition(tmpContext, True, 0)

                'Get contextual angle
                Dim FlipStack As New VeltaNoDictionary
                FlipStack.Add(TmpVeltaNoObject.TopLevelParentGraphicalElement, "")
                Dim tmpAngle As Integer
                tmpAngle = TmpVeltaNoObject.GetContextAngle(FlipStack, False, True)

                'Get combined scales
                Dim tmpPathTransformScale As Single
                tmpPathTransformScale = TmpVeltaNoObject.GetCombinedScalesEx(False)

                'Get the object path scaled and translated in relation with the given context
                Dim tmpPath As System.Drawing.Drawing2D.GraphicsPath
                ' The object path is cloned before it is scaled, rotated by the context angle and
                ' moved to the context position, so the object's own path is not changed. The
                ' transformed copy is disposed once its bounds have been read.
                tmpPath = TmpVeltaNoObject.GetScaledAndTranslatedPath(CType(TmpVeltaNoObject.ObjectPath(TmpVeltaNoObject.TopLevelParentGraphicalElement).Clone, System.Drawing.Drawing2D.GraphicsPath), tmpPathTransformScale, 1, tmpAngle, tmpPosition, Nothing)

                ' Find sheet BoundingBox
                Dim tmpRectangleF As RectangleF = tmpPath.GetBounds
                tmpPath.Dispose()
                Dim BoundingBoxPoint1 As Point = New Point(CInt(tmpRectangleF.X), CInt(tmpRectangleF.Y))
                Dim BoundingBoxPoint2 As Point = New Point(CInt(tmpRectangleF.Right), CInt(tmpRectangleF.Bottom))

                ' For example, boxes (10,20)-(30,40) and (5,25)-(50,35) give XMin 5, XMax 50, YMin
                ' 20 and YMax 40. The result is the rectangle at (5,20) with width 45 and height
                ' 20.
                If XMin > BoundingBoxPoint1.X Or Not FirstCoordinate Then XMin = BoundingBoxPoint1.X
                If XMax < BoundingBoxPoint2.X Or Not FirstCoordinate Then XMax = BoundingBoxPoint2.X
                If YMin > BoundingBoxPoint1.Y Or Not FirstCoordinate Then YMin = BoundingBoxPoint1.Y
                If YMax < BoundingBoxPoint2.Y Or Not FirstCoordinate Then YMax = BoundingBoxPoint2.Y
                FirstCoordinate = True
            End If
        Next

        ReferencedDisplayedArea = New Rectangle()
        ReferencedDisplayedArea.X = XMin
        ReferencedDisplayedArea.Y = YMin
        ReferencedDisplayedArea.Width = XMax - XMin
        ReferencedDisplayedArea.Height = YMax - YMin
        ' A zero height or width is raised to 1, so a flat or single-point selection still gives a
        ' usable reference area. If every item was excluded, the result is (0,0) with size 1×1.
        If ReferencedDisplayedArea.Height = 0 Then
            ReferencedDisplayedArea.Height = 1
        End If
        If ReferencedDisplayedArea.Width = 0 Then
            ReferencedDisplayedArea.Width = 1
        End If
        Return True

    End Function

    ''' <summary>
    ''' Adds 90 to the angle of each selected item. Stretchable layout instances use their own
    ''' Rotate90Left instead of changing their angle directly.
    ''' </summary>
    Private Sub Rotate90Left()
        If Not CheckForRotateOrFlip() Then Exit Sub
        For Each TmpSelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList()
            Dim TmpSelectedGraphicalEditorItem As VeltaNoGraphicalEditorItem
            TmpSelectedGraphicalEditorItem = CType(TmpSelectedVeltaNoUIItem, VeltaNoGraphicalEditorItem)

            Dim TmpLayoutInstance = TryCast(TmpSelectedGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoStretchableLayoutInstance)
            If IsNothing(TmpLayoutInstance) Then
                TmpSelectedGraphicalEditorItem.SourceVeltaNoGraphicalObject.Angle(Nothing) += 90
            Else
                TmpLayoutInstance.Rotate90Left()
            End If
        Next

        Dim TmpView As VeltaNoView
        TmpView = TryCast(Me.ActiveView, VeltaNoView)
        ' With an active graphical view, the graphical display closes the user function call;
        ' otherwise the form closes it.
        If TmpView IsNot Nothing Then
            TmpView.GraphicalDisplay.CloseGraphicalEditorUserFunctionCall(cstRotate90Left)
        Else
            Me.CloseUserFunctionCall(cstRotate90Left, False)
        End If
    End Sub

    ''' <summary>
    ''' The mirror of Rotate90Left: it subtracts 90 from each angle and calls Rotate90Right on
    ''' stretchable layout instances.
    ''' </summary>
    Private Sub Rotate90Right()
        If Not CheckForRotateOrFlip() Then Exit Sub
        For Each TmpSelectedVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList()
            Dim TmpSelectedGraphicalEditorItem As VeltaNoGraphicalEditorItem
            TmpSelectedGraphicalEditorItem = CType(TmpSelectedVeltaNoUIItem, VeltaNoGraphicalEditorItem)

            Dim TmpLayoutInstance = TryCast(TmpSelectedGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoStretchableLayoutInstance)
            If IsNothing(TmpLayoutInstance) Then
                TmpSelectedGraphicalEditorItem.SourceVeltaNoGraphicalObject.Angle(Nothing) -= 90
            Else
                TmpLayoutInstance.Rotate90Right()
            End If
        Next
        Dim TmpView As VeltaNoView
        TmpView = TryCast(Me.ActiveView, VeltaNoView)
        If TmpView IsNot Nothing Then
            TmpView.GraphicalDisplay.CloseGraphicalEditorUserFunctionCall(cstRotate90Right)
        Else
            Me.CloseUserFunctionCall(cstRotate90Right, False)
        End If
    End Sub

    ''' <summary>
    ''' Grid snapping and sub-grid snapping cannot both be locked: locking this one unlocks the
    ''' sub-grid item. The default snap status is then recomputed from both items.
    ''' </summary>
    Private Sub SnapOrUnsnapToGrid(RibbonItem As VeltaNoRibbonItem)
        If RibbonItem.Status = Statuses.Locked Then GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem.Status = Statuses.Unlocked
        Me.SetDefaultSnapStatus()
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
    End Sub

    ''' <summary>
    ''' The mirror of SnapOrUnsnapToGrid: locking the sub-grid unlocks the grid item before the snap
    ''' status is recomputed.
    ''' </summary>
    Private Sub SnapOrUnsnapToSubGrid(RibbonItem As VeltaNoRibbonItem)
        If RibbonItem.Status = Statuses.Locked Then GraphicalDisplaySnapOrUnsnapToGridRibbonItem.Status = Statuses.Unlocked
        Me.SetDefaultSnapStatus()
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
    End Sub

End Class
