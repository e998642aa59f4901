' Routes each ribbon command for the editor form to its handler, chosen by the exact FunctionCall
' text of the clicked ribbon item. Many handlers sit between InitialiseUserFunctionCall and
' CloseUserFunctionCall under one call name, so the opening call comes first and the close comes
' last. Some branches run the action only when the opening call returns True, and others ignore
' that result. A few branches work through the active view's graphical display and do nothing when
' that view is not a VeltaNoView. Any text not matched here goes, together with MultiItems, to the
' base form's ExecuteFunctionCall.
Option Strict On

Imports System.Windows.Forms
Imports WW
Imports WW.Cad
Imports WW.Cad.Drawing
Imports WW.Cad.IO
Imports WW.Cad.Model
Imports WW.Math
Imports WW.Math.Geometry
Imports ElviNo
Imports RalraRia
Imports InputDialogLibrary
Imports ElviNo.VeltaNoGraphicalElement
Imports ElviNo.VeltaNoInterfaces


Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor

    REM =====================================================
    REM command function entry mechanism
    REM =====================================================
    '================================================================
    'this function executes the function call specified by the ribbon item
    '================================================================

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem,
                                             Optional MultiItems As Boolean = False)
        Dim ExecuteDefaultCall As Boolean = True
        ' TryCast yields Nothing when there is no active view or it is not a VeltaNoView. Branches
        ' that use CurrentView depend on a VeltaNoView being active.
        Dim CurrentView As VeltaNoView = TryCast(ActiveView, VeltaNoView)

        ' Dispatch is on the exact FunctionCall text, and only the first Case that matches runs.
        ' Visual Basic never falls through, so a constant whose value equals an earlier label
        ' never reaches its own branch. Every branch ends the sub whether or not it has Exit Sub,
        ' since nothing follows End Select.
        Select Case RibbonItem.FunctionCall
            ' The view-opening, selection and grid commands that follow call their handler
            ' directly, with no InitialiseUserFunctionCall or CloseUserFunctionCall around it.
            Case "OpenView"
                Me.OpenView()
                Exit Sub
            Case cstOpenLayoutInView
                Me.OpenLayoutInView()
                Exit Sub
            Case cstSelectionMode
                ' Selection mode returns the form to idle by passing True for both of SetToIdle's
                ' optional flags; no ribbon item is needed.
                Me.SetToIdle(True, True)
                Exit Sub
            Case cstShowOrHideGrid
                ' The grid and snap toggles pass the clicked ribbon item to their handler, while
                ' the rotate and flip branches below pass no ribbon item at all.
                Me.ShowOrHideGrid(RibbonItem)
                Exit Sub
            Case cstShowOrHideSubGrid
                Me.ShowOrHideSubGrid(RibbonItem)
                Exit Sub
            Case cstSnapOrUnsnapToGrid
                Me.SnapOrUnsnapToGrid(RibbonItem)
                Exit Sub
            Case cstSnapOrUnsnapToSubGrid
                Me.SnapOrUnsnapToSubGrid(RibbonItem)
                Exit Sub
            ' Each rotation and flip opens and closes a user function call under its own constant,
            ' with False as the second argument of both calls.
            Case cstRotate90Left
                ' The result of the opening call is not tested here, so the rotation and the close
                ' always run.
                Me.InitialiseUserFunctionCall(cstRotate90Left, False)
                Me.Rotate90Left()
                Me.CloseUserFunctionCall(cstRotate90Left, False)
                Exit Sub
            Case cstRotate90Right
                Me.InitialiseUserFunctionCall(cstRotate90Right, False)
                Me.Rotate90Right()
                Me.CloseUserFunctionCall(cstRotate90Right, False)
                Exit Sub
            Case cstFlipHorizontally
                Me.InitialiseUserFunctionCall(cstFlipHorizontally, False)
                ' Both flip branches share Flip and differ only in the FlipOrientations value they
                ' pass: FlippedHorizontally here and FlippedVertically below.
                Me.Flip(ElviNo.VeltaNoGraphicalElement.FlipOrientations.FlippedHorizontally)
                Me.CloseUserFunctionCall(cstFlipHorizontally, False)
                Exit Sub
            Case cstFlipVertically
                Me.InitialiseUserFunctionCall(cstFlipVertically, False)
                Me.Flip(ElviNo.VeltaNoGraphicalElement.FlipOrientations.FlippedVertically)
                Me.CloseUserFunctionCall(cstFlipVertically, False)
                Exit Sub
            Case cstCreateImage
                ' cstCreateImage only calls SetImageFileToInsert, and unlike rotation no user
                ' function call is opened around it here.
                Me.SetImageFileToInsert()
                Exit Sub
            Case cstCreateGraphicalGrouping
                Me.CreateGraphicalGrouping()
                Exit Sub
            Case cstCreateGraphicalBlock
                Me.CreateGraphicalBlock()
                Exit Sub
            Case cstCreateTitleBlock
                Me.CreateTitleBlock()
                Exit Sub
            Case cstMoveConnectionTextOnAxis
                ' Moving connection text starts on the active view's graphical display with the
                ' ribbon item; when no VeltaNoView is active the branch ends without action.
                If CurrentView Is Nothing = False Then CurrentView.GraphicalDisplay.InitialiseConnectionNumberOnAxis(RibbonItem)
                Exit Sub
            Case cstCreateTextFromTemplate
                Me.CreateTextFromTemplate()
                Exit Sub
            Case cstShowSpecificProperty
                ' ExecuteDefaultCall is True and is not reassigned before here, so this test means
                ' "Shift is held". With Shift held the command creates text from a template;
                ' otherwise it shows the single property.
                If My.Computer.Keyboard.ShiftKeyDown = ExecuteDefaultCall Then
                    Me.CreateTextFromTemplate()
                Else
                    Me.ShowSpecificProperty()
                End If
                Exit Sub
            Case cstLinkWith
                ' Linking needs a VeltaNoView; without one the command does nothing.
                If CurrentView Is Nothing = False Then Me.ProcessLinkWith(RibbonItem, CurrentView)
                Exit Sub
            Case cstLinkOPRs
                ' For cstLinkOPRs the only work done here is clearing SourceOPRForInsertionProcess
                ' to Nothing; nothing else is called.
                Me.SourceOPRForInsertionProcess = Nothing
                Exit Sub
            Case "AddConnectionPointGroup"
                Me.AddConnectionPointGroupToWorkBlock()
                Exit Sub
            Case cstLayoutTerminalStrip
                ' Terminal strip layout is bracketed like rotation and ignores the opening result,
                ' so the layout is inserted whatever the opening call returns.
                Me.InitialiseUserFunctionCall(cstLayoutTerminalStrip, False)
                Me.InsertTerminalStripLayout()
                Me.CloseUserFunctionCall(cstLayoutTerminalStrip, False)
                Exit Sub
            ' Claimed here with no action, so this command never reaches the base form's handling.
            Case "InsertCableIndicator"
                Exit Sub
            Case cstOpenEditableGraphicalObject
                ' The call opens with True and closes with False, and
                ' OpenSelectedEditableGraphicalObject receives Nothing and runs whatever the
                ' opening call returns.
                Me.InitialiseUserFunctionCall(cstOpenEditableGraphicalObject, True)
                Me.OpenSelectedEditableGraphicalObject(Nothing)
                Me.CloseUserFunctionCall(cstOpenEditableGraphicalObject, False)
                Exit Sub
            Case cstDisplayLargeCursorCross
                Me.DisplayOrHideLargeCursorCross(RibbonItem)
                Exit Sub
            Case cstFormatPainter
                Me.SetFormatPainter(RibbonItem)
                Exit Sub
            Case cstAlignObjects
                ' Object alignment, like moving connection text, starts on the active view's
                ' graphical display and needs a VeltaNoView.
                If CurrentView Is Nothing = False Then CurrentView.GraphicalDisplay.InitialiseAlignObjects(RibbonItem)
                Exit Sub
            Case cstInsertSystemSubSchematic
                ' Inserting a system sub-schematic passes the ribbon item to
                ' SetGraphicalObjectToImplement, with no user function call opened here.
                Me.SetGraphicalObjectToImplement(RibbonItem)
                Exit Sub
            Case cstSetBlockInsertionPoint
                Me.SetBlockInsertionPoint(RibbonItem)
                Exit Sub
            Case "LayoutElement"
                ' Here the action and its closing call run only when InitialiseUserFunctionCall
                ' returns True. A refused call is neither run nor closed. Branches that ignore the
                ' result run the action and the close whatever it returns.
                If Me.InitialiseUserFunctionCall("LayoutElement", False) = True Then
                    Me.LayoutElement()
                    Me.CloseUserFunctionCall("LayoutElement", False)
                End If
                Exit Sub
            Case "LayoutSubPart"
                If Me.InitialiseUserFunctionCall("LayoutSubPart", False) = True Then
                    Me.LayoutSubParts()
                    Me.CloseUserFunctionCall("LayoutSubPart", False)
                End If
                Exit Sub

            Case cstInsertLayoutRepresentation
                Me.InitialiseUserFunctionCall(cstInsertLayoutRepresentation, False)
                ' This bracketed branch calls InsertLayoutRepresentation with False, while the
                ' "InsertLayoutRepresentationOnCurrentSheet" branch further down calls a separate
                ' method with no bracketing.
                Me.InsertLayoutRepresentation(False)
                Me.CloseUserFunctionCall(cstInsertLayoutRepresentation, False)
                Exit Sub
            Case "AddRail"
                ' The rail and wire duct commands call their Initialise methods with the ribbon
                ' item and open no user function call here.
                Me.InitialiseAddRail(RibbonItem)
                Exit Sub
            Case "AddWireDuct"
                Me.InitialiseAddWireDuct(RibbonItem)
                Exit Sub
            ' Only repaints the form; no other work is done for this command here, and it is kept
            ' out of the base handling.
            Case "DisplayOrHideClearance"
                Me.Refresh()
                Exit Sub
            Case cstOpenLayoutView
                Me.OpenLayoutView()
                Exit Sub
            Case cstOpenTerminalStripView
                ' The terminal strip view opens with Nothing as its argument, and like the other
                ' view-opening commands around it, it has no bracketing.
                Me.OpenTerminalStripView(Nothing)
                Exit Sub
            Case cstOpenConnectorTableView
                Me.OpenConnectorTableView()
                Exit Sub
            Case cstOpenWireListView
                Me.OpenWireListView()
                Exit Sub
            Case "AutoInsertCommons"
                ' The PLC commons branch and the two IO assignment branches open with True and
                ' close with False, and each runs its action whatever the opening call returns.
                Me.InitialiseUserFunctionCall("AutoInsertCommons", True)
                Me.AutoInsertPLCCommons()
                Me.CloseUserFunctionCall("AutoInsertCommons", False)
                Exit Sub
            Case "AssignIOsToPLCModule"
                Me.InitialiseUserFunctionCall("AssignIOsToPLCModule", True)
                Me.AssignIOsToModule()
                Me.CloseUserFunctionCall("AssignIOsToPLCModule", False)
                Exit Sub
            Case "AssignIO"
                Me.InitialiseUserFunctionCall("AssignIO", True)
                Me.AssignIOToSingleChannel()
                Me.CloseUserFunctionCall("AssignIO", False)
                Exit Sub
            Case "TransferOnOtherLayout"
                ' TransferOnOtherLayout is the only branch in this group that passes True to both
                ' the opening call and the closing call.
                Me.InitialiseUserFunctionCall("TransferOnOtherLayout", True)
                Me.TransferOnOtherLayout()
                Me.CloseUserFunctionCall("TransferOnOtherLayout", True)
                Exit Sub
            Case cstMemoryClean
                ' Memory cleaning and list block splitting run with no user function call around
                ' them.
                Me.MemoryClean()
                Exit Sub
            Case cstSplitListBlock
                Me.InitialiseSplitListBlock()
                Exit Sub
            Case cstGeneratePLCSchematics
                ' Generation and its close run only if the call is accepted, and both pass True as
                ' the second argument.
                If Me.InitialiseUserFunctionCall(cstGeneratePLCSchematics, True) = True Then
                    Me.GeneratePLCSchematics()
                    Me.CloseUserFunctionCall(cstGeneratePLCSchematics, True)
                End If
                Exit Sub
            Case "AddComponent"
                ' The opening result is ignored, so AddComponent always runs and the call is then
                ' closed with True.
                Me.InitialiseUserFunctionCall("AddComponent", False)
                Me.AddComponent()
                Me.CloseUserFunctionCall("AddComponent", True)
                Exit Sub
            Case "CreatePLCModuleGraphicalBlock"
                ' The graphical block is generated without bracketing, and the form is then
                ' repainted with Refresh.
                Me.GenerateGraphicalBlock()
                Me.Refresh()
                Exit Sub
            ' All these channel and terminal commands share one handler. It receives the ribbon
            ' item, which is the only thing that tells these commands apart at this point.
            Case "AddFeedCommon",
                "AddReturnCommon",
                "AddLeftGenericTerminal",
                "AddRightGenericTerminal",
                "AddDOChannel",
                "AddDIChannel",
                "AddAOChannel",
                "AddAIChannel",
                "AddLeftComPort",
                "AddRightComPort",
                "AddRelayChannel"
                Me.AddComponentChannel(RibbonItem)
                Exit Sub
            Case cstOpenPLCModule
                ' Opening a PLC module opens the call with True and closes it with False, and it
                ' ignores the opening result.
                Me.InitialiseUserFunctionCall(cstOpenPLCModule, True)
                Me.OpenPLCModule()
                Me.CloseUserFunctionCall(cstOpenPLCModule, False)
                Exit Sub
            Case "OpenComponen"
                ' Opening a component is bracketed under the "AddComponent" call name, the same
                ' name the AddComponent branch uses, though with the flags the other way round.
                Me.InitialiseUserFunctionCall("AddComponent", True)
                Me.OpenComponent()
                Me.CloseUserFunctionCall("AddComponent", False)
                Exit Sub

            Case cstEditManufacturersList
                ' From here down to cstOpenTemplateBlockForClass each command calls its handler
                ' directly, with no user function call around it; OpenClass receives Nothing.
                Me.EditManufacturersList()
                Exit Sub
            Case cstOpenClass
                Me.OpenClass(Nothing)
                Exit Sub
            Case cstExploreClass
                Me.ExploreClass()
                Exit Sub
            Case cstAccessDrawingToolsTutorial
                Me.AccessDrawingToolsTutorial()
                Exit Sub
            Case cstAccessCatalogueToolsTutorial
                Me.AccessCatalogueToolsTutorial()
                Exit Sub
            Case cstAccessBlockGeneratorTutorial
                Me.AccessBlockGeneratorTutorial()
                Exit Sub
            Case cstAccessTerminalStipTutorials
                Me.AccessTerminalStripTutorials()
                Exit Sub
            Case cstAccessGetStartedTutorials
                Me.AccessGetStartedTutorials()
                Exit Sub
            Case cstAccessGetBetterTutorials
                Me.AccessGetBetterTutorials()
                Exit Sub
            Case cstAccessGetFlyingTutorials
                Me.AccessGetFlyingTutorials()
                Exit Sub
            Case cstAccessPrintingTutorial
                Me.AccessPrintingTutorials()
                Exit Sub
            Case cstAccessAllTutorials
                Me.AccessAllTutorials()
                Exit Sub
            Case cstAccessForums
                Me.AccessForum()
                Exit Sub
            Case cstOpenLibrary
                Me.OpenLibrary()
                Exit Sub
            Case "AddCrossRef"
                Me.AddCrossRefToSelectedWorkBlock()
                Exit Sub
            Case cstCleanUnusedBlocks
                Me.CleanUnusedBlocks()
                Exit Sub
            Case cstOpenTemplateBlockForClass
                Me.OpenTemplateBlockForClass()
                Exit Sub
            Case "SpecifyPosition"
                ' The position and layout dimension commands run and close only when the opening
                ' call returns True, as in the "LayoutElement" branch.
                If Me.InitialiseUserFunctionCall("SpecifyPosition", False) = True Then
                    Me.SpecifyPosition()
                    Me.CloseUserFunctionCall("SpecifyPosition", False)
                End If
                Exit Sub
            Case "SetLayoutDimension"
                If Me.InitialiseUserFunctionCall("SetLayoutDimension", False) = True Then
                    Me.SetLayoutDimension()
                    Me.CloseUserFunctionCall("SetLayoutDimension", False)
                End If
                Exit Sub
            Case cstUnlinkOPRs
                ' Unlinking and the scale factor are both bracketed and both ignore the opening
                ' result; unlinking opens with False and the scale factor opens with True.
                Me.InitialiseUserFunctionCall(cstUnlinkOPRs, False)
                Me.UnlinkOPRs()
                Me.CloseUserFunctionCall(cstUnlinkOPRs, False)
                Exit Sub
            Case cstScaleFactor
                Me.InitialiseUserFunctionCall(cstScaleFactor, True)
                Me.SpecifyScaleFactor()
                Me.CloseUserFunctionCall(cstScaleFactor, False)
                Exit Sub
            Case "ResetLink"
                Me.InitialiseUserFunctionCall("ResetLink", True)
                ' ResetLink opens with True and closes with False, and it runs whatever the
                ' opening call returns.
                Me.ResetLinkForWorkBlocks()
                Me.CloseUserFunctionCall("ResetLink", False)
            Case "SpaceHorzontally"
                ' Both spacing branches share SpaceLayoutObjects and differ only in the
                ' SpacingOrientations value they pass.
                Me.SpaceLayoutObjects(ElviNo.VeltaNoLayoutBlock.SpacingOrientations.Horizontally)
                Exit Sub
            Case "cstDrawSpaceVertically"
                Me.SpaceLayoutObjects(ElviNo.VeltaNoLayoutBlock.SpacingOrientations.Vertically)
                Exit Sub
            Case cstOnLineCatalogueMassUpload
                ' The mass catalogue upload, new connection and elements-without-layout commands
                ' call their handlers directly.
                Me.MassOnLineCatalogueUpload()
                Exit Sub
            Case cstCreateNewConnection
                Me.CreateNewConnection()
                Exit Sub
            Case cstShowElementsWithNoLayout
                Me.ShowElementsWithNotLayout()
                Exit Sub
            Case "SwapCableWires"
                ' These two swaps are bracketed through the session rather than through the form's
                ' own InitialiseUserFunctionCall. They run only when the session accepts the call.
                If VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("SwapCableWires", True) Then
                    Me.SwapCableWires()
                    VeltaNoGlobalStuff.Session.CloseUserFunctionCall("SwapCableWires", True)
                End If
                Exit Sub
            Case "SwapConnectorPins"
                If VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("SwapConnectorPins", True) Then
                    Me.SwapConnectorPins()
                    VeltaNoGlobalStuff.Session.CloseUserFunctionCall("SwapConnectorPins", True)
                End If
                Exit Sub
            Case cstDisplayWelcomeWindow
                ' The welcome window is shown by passing True to ShowWelcomeForm.
                Me.ShowWelcomeForm(True)
                Exit Sub
            Case "InsertListBlock"
                ' This branch opens "InsertListBlock" and calls InsertListBlock with Nothing, but
                ' it makes no CloseUserFunctionCall here and does not test the opening result.
                Me.InitialiseUserFunctionCall("InsertListBlock", False)
                Me.InsertListBlock(Nothing)
                Exit Sub
            Case "ImportDwgOrDxf"
                ' The import runs only when the opening call, made with True, returns True; the
                ' call is then closed with False.
                If Me.InitialiseUserFunctionCall("ImportDwgOrDxf", True) Then
                    Me.ImportDwgOrDxf()
                    Me.CloseUserFunctionCall("ImportDwgOrDxf", False)
                End If
                Exit Sub
            Case cstRunQuickSetup
                ' Quick setup opens and closes with False, and browsing the class catalogue opens
                ' with True and closes with False; both ignore the opening result.
                Me.InitialiseUserFunctionCall(cstRunQuickSetup, False)
                Me.RunQuickSetup()
                Me.CloseUserFunctionCall(cstRunQuickSetup, False)
            Case cstBrowseClassCatalogue
                Me.InitialiseUserFunctionCall(cstBrowseClassCatalogue, True)
                Me.BrowseClassCatalogue()
                Me.CloseUserFunctionCall(cstBrowseClassCatalogue, False)
            Case cstOpenCataloguePart
                ' Opening a catalogue part calls its handler directly, with no user function call.
                Me.OpenCataloguePart()
            Case cstCreateNewComponent
                Me.InitialiseUserFunctionCall(cstCreateNewComponent, False)
                ' Runs the same AddComponent action as the "AddComponent" branch, but opened and
                ' closed under its own call name.
                Me.AddComponent()
                Me.CloseUserFunctionCall(cstCreateNewComponent, True)
            Case "AddChannelsToBlock"
                ' AddChannelsToBlock uses False on both calls, whereas ShowOrHideForcedNC below
                ' opens with False and closes with True.
                Me.InitialiseUserFunctionCall("AddChannelsToBlock", False)
                Me.AddChannelsToBlock()
                Me.CloseUserFunctionCall("AddChannelsToBlock", False)
            Case cstShowOrHideForcedNC
                Me.InitialiseUserFunctionCall(cstShowOrHideForcedNC, False)
                Me.ShowOrHideForcedNC()
                Me.CloseUserFunctionCall(cstShowOrHideForcedNC, True)
            Case cstShowOrHideOptionView
                ' The option view toggle and the previous-tab and next-tab commands call their
                ' handlers directly.
                Me.ShowOrHideOptionView()
            Case "LayoutFromCatalogue"
                ' As in the other layout branches, laying out a catalogue part and closing the
                ' call happen only when the opening call returns True.
                If Me.InitialiseUserFunctionCall("LayoutFromCatalogue", False) = True Then
                    Me.LayoutPartFromCatalogue()
                    Me.CloseUserFunctionCall("LayoutFromCatalogue", False)
                End If
            Case cstDisplayPreviousTab
                Me.DisplayPreviousTab()
            Case cstDisplayNextTab
                Me.DisplayNextTab()
            Case "InsertPinOutTable"
                ' The pinout table is inserted from the selected block, with no user function call
                ' opened here.
                Me.InsertPinOutTableFromSelectedBlock()
            Case "ResetConnectionTextPosition"
                ' Resetting connection text positions opens with True and closes with False, and
                ' it ignores the opening result.
                Me.InitialiseUserFunctionCall("ResetConnectionTextPosition", True)
                Me.ResetConnectiontextPositionBasedOnSelectedLibraryConnection()
                Me.CloseUserFunctionCall("ResetConnectionTextPosition", False)
            Case "InsertLayoutRepresentationOnCurrentSheet"
                ' Unlike the cstInsertLayoutRepresentation branch, this one calls its method
                ' directly, with no opening or closing call.
                Me.InsertLayoutRepresentationOnCurrentSheet()
            Case cstImportPackagedPartToCatalogue
                ' The packaged part import uses False on both calls and passes an empty string as
                ' its argument.
                Me.InitialiseUserFunctionCall(cstImportPackagedPartToCatalogue, False)
                Me.ImportPackagedPartToCatalogue("")
                Me.CloseUserFunctionCall(cstImportPackagedPartToCatalogue, False)
            ' Both command names run the same action under the single call name
            ' "AddPinOutAttribute".
            Case "AddPinOutAttribute", "AddPinOutAttributeFromPinoutInfoTab"
                If Me.InitialiseUserFunctionCall("AddPinOutAttribute", False) Then
                    Me.AddPinOutAttributeOnLayoutBlock()
                    Me.CloseUserFunctionCall("AddPinOutAttribute", False)
                End If
            Case "InsertInsertPinOutBlock"
                ' Inserting pinout blocks, and closing the call with False, happen only when the
                ' opening call returns True.
                If Me.InitialiseUserFunctionCall("InsertInsertPinOutBlock", False) Then
                    Me.InsertPinoutBlocks()
                    Me.CloseUserFunctionCall("InsertInsertPinOutBlock", False)
                End If
            ' Any command not listed goes to the base form with the same ribbon item. MultiItems
            ' is only used on this path.
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub


End Class
