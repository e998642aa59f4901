' Editor command handlers link connection points, build pin-out and layout content, import
' catalogue packages and drawings, browse catalogue parts, swap connector pins or cable wires,
' switch tabs and flip display flags. Most handlers start from the current selection in
' SelectedVeltaNoUIItems or from the active view. They then drive one or two ShowExplorer pickers,
' each filtered by a named explorer query looked up on a domain object, and take the first
' returned item as the user's choice. Several handlers leave their result in shared editor state
' rather than inserting it: ElementsToLayout holds layout blocks waiting to be placed, and
' Session.InstantViewBeingInserted holds a list block being pasted. Empty selections, cancelled
' pickers and failed casts mostly end a handler without any message.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor

    ''' <summary>
    ''' With exactly one connection point block selected, that block is asked to link with a port.
    ''' Otherwise the ribbon item's state decides: a checked item starts object linking in the
    ''' current view's graphical display, and an unchecked one returns the editor to its idle
    ''' functions.
    ''' </summary>
    Private Sub ProcessLinkWith(RibbonItem As VeltaNoRibbonItem, CurrentView As VeltaNoView)
        Dim oConnectionPointBlock As VeltaNoConnectionPointBlock = GetSingleSelectedConnectionPointBlock()
        If oConnectionPointBlock IsNot Nothing Then
            oConnectionPointBlock.RequestLinkWithPort(True)
        Else
            If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Checked Then
                CurrentView.GraphicalDisplay.StartLinkObjects()
            Else
                ResetIdleFunctions()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the source object only when exactly one UI item is selected and that object is a
    ''' connection point block. Zero or several selected items, or any other object type, give
    ''' Nothing.
    ''' </summary>
    Private Function GetSingleSelectedConnectionPointBlock() As VeltaNoConnectionPointBlock
        If Me.SelectedVeltaNoUIItems.Count = 0 OrElse Me.SelectedVeltaNoUIItems.Count > 1 Then
            Return Nothing
        End If
        Return TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoConnectionPointBlock)
    End Function

    ''' <summary>
    ''' This is a two-step picker. First the user chooses a connection port of the layout's parent
    ''' work object through the "Connection ports" query. Then the user chooses a text template of
    ''' that port's class through "Text templates". The template builds a text object in the layout,
    ''' and the text is linked to the port with the "IsReferenceOf" relation. Each step exits
    ''' quietly if nothing usable is chosen.
    ''' </summary>
    Private Sub AddPinOutAttributeOnLayoutBlock()
        If Not Me.IsShownElementLayoutBlock() Then
            Exit Sub
        End If
        Dim CurrentLayout As VeltaNoLayoutBlock = TryCast(Me.MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoLayoutBlock)
        If CurrentLayout Is Nothing Then
            Exit Sub
        End If

        If CurrentLayout.ParentWorkObject Is Nothing Then
            Exit Sub
        End If
        'Here we display the explorer with list of pins to look for in order to create pin-out block
        Dim oQueryConnectorPins As VeltaNoExplorerQuery = Nothing
        ' If the work object has no query under this name, oQueryConnectorPins stays Nothing and
        ' ShowExplorer receives Nothing as its query.
        If CurrentLayout.ParentWorkObject.ExplorerQueries(Nothing).ContainsKey("Connection ports") Then
            oQueryConnectorPins = CurrentLayout.ParentWorkObject.ExplorerQueries(Nothing)("Connection ports")
        End If
        Dim ConnectorPins As List(Of VeltaNoObject) = Me.ShowExplorer((CurrentLayout).ParentWorkObject, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.ExplorerView,
                                                                      ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial,
                                                                      "", oQueryConnectorPins, True, "", False, False, False, False)
        If ConnectorPins Is Nothing OrElse ConnectorPins.Count = 0 Then
            Exit Sub
        End If
        ' Only the first returned object is used; any further picks are ignored.
        Dim oConnectorPin As VeltaNoConnectionPort = TryCast(ConnectorPins(0), VeltaNoConnectionPort)
        If oConnectorPin Is Nothing OrElse oConnectorPin.Class Is Nothing Then
            Exit Sub
        End If
        Dim oQueryTextTemplate As VeltaNoExplorerQuery = Nothing
        If oConnectorPin.Class.ExplorerQueries(Nothing).ContainsKey("Text templates") Then
            oQueryTextTemplate = oConnectorPin.Class.ExplorerQueries(Nothing)("Text templates")
        End If
        ' ConnectorPins is reused for the template picker's result, so from here on it holds
        ' templates, not pins.
        ConnectorPins = Me.ShowExplorer(oConnectorPin.Class, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.ExplorerView,
                                                             ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial,
                                                             "", oQueryTextTemplate, True, "", False, False, False, False)
        If ConnectorPins Is Nothing OrElse ConnectorPins.Count = 0 Then
            Exit Sub
        End If
        Dim oTextTemplate As VeltaNoTextTemplate = TryCast(ConnectorPins(0), VeltaNoTextTemplate)
        If oTextTemplate Is Nothing Then
            Exit Sub
        End If
        ' Any exception from building or linking the text is swallowed, so the user sees no
        ' message and no text is added.
        Try
            Dim oNewText As VeltaNoTextObject = oTextTemplate.GetTextObject(CurrentLayout)
            oNewText.LinkWith(oConnectorPin, "IsReferenceOf", Nothing, True)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' All upload work belongs to VeltaNoMassCatalogueUploadProcess; this handler only creates that
    ''' object and then calls Close on it.
    ''' </summary>
    Private Sub MassOnLineCatalogueUpload()
        Dim oUploadThreadProcess As New ElviNo.VeltaNoMassCatalogueUploadProcess
        oUploadThreadProcess.Close()
    End Sub

    ''' <summary>
    ''' Loads a package file, either passed in or chosen in an open-file dialog. The package that
    ''' owns the loaded work object is imported into the session's current library, and the
    ''' temporarily loaded work object is then closed. Refresh is suspended while loading and
    ''' importing, and the undo stacks are reset once the import finishes.
    ''' </summary>
    Private Sub ImportPackagedPartToCatalogue(Optional ByVal FilePath As String = "")
        Dim WasLastLoadFileBrowsed As Boolean = False
        ' No path from the caller means the user is asked for one, and showing that dialog needs
        ' an active UI.
        If FilePath = "" Then
            If VeltaNoGlobalStuff.Session.ActiveUI Is Nothing Then
                Exit Sub
            End If
            FilePath = VeltaNoGlobalStuff.Session.ActiveUI.ShowOpenFileDialog(VeltaNoGlobalStuff.Session.LastOpenedFileFolder, "", "")
        Else
            ' Despite its name, the flag is set when the caller supplied the path. The folder is
            ' therefore stored as LastOpenedFileFolder only for paths chosen in the dialog.
            WasLastLoadFileBrowsed = True
        End If
        VeltaNoGlobalStuff.Session.SuspendRefresh = True
        Dim oLoadedObjectStructure As VeltaNoObject = Nothing
        ' A path that does not name an existing file, such as a cancelled dialog, ends the import
        ' here.
        If System.IO.File.Exists(FilePath) Then
            If ElviNo.VeltaNoPackage.IsFileVeltaNoPackageFile(FilePath) = False Then
                VeltaNoGlobalStuff.Session.ShowMessage("The file selected is not a VeltaNo Package file.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            oLoadedObjectStructure = ElviNo.VeltaNoIO.LoadObjectStructure(ElviNo.VeltaNoIO.VeltaNoIOTypes.Digest, VeltaNoGlobalStuff.Session, FilePath, False, "", False, False, False)
            If oLoadedObjectStructure IsNot Nothing Then
                If WasLastLoadFileBrowsed = False Then
                    VeltaNoGlobalStuff.Session.LastOpenedFileFolder = System.IO.Path.GetDirectoryName(FilePath)
                End If
            End If
        Else
            Exit Sub
        End If
        Dim oWorkObject As VeltaNoWorkObject = TryCast(oLoadedObjectStructure, VeltaNoWorkObject)
        If oWorkObject IsNot Nothing Then
            ' The loaded object's environment must be a VeltaNoPackage; any other content is
            ' skipped without a message.
            Dim oPackage As VeltaNoPackage = TryCast(oWorkObject.Environment(True), VeltaNoPackage)
            If oPackage IsNot Nothing Then
                ' The import process receives the package and the session's current library. Close
                ' is called on it before the loaded work object is closed.
                Dim oPackageImportThread As New VeltaNoPackageImportThreadingProcess(oPackage, VeltaNoGlobalStuff.Session.CurrentLibrary)
                oPackageImportThread.Close()
                oWorkObject.CloseObject(False)
            End If
        End If
        VeltaNoGlobalStuff.Session.SuspendRefresh = False
        VeltaNoGlobalStuff.Session.ResetUndoStacks()
    End Sub

    ''' <summary>
    ''' Shows the "Unrepresented pin-out blocks" query of the selection's root work object. Each
    ''' chosen layout block flagged as PinOutBlock is queued in ElementsToLayout for placement.
    ''' </summary>
    Private Sub InsertPinoutBlocks()
        Dim oRootWObj As VeltaNoWorkObject = Nothing
        ' With several selected items, the root of the last item that has a source object wins.
        ' For example, items from work objects A then B give B.
        For Each oUIItm As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In Me.SelectedVeltaNoUIItems.InnerList
            If oUIItm.SourceVeltaNoObject IsNot Nothing Then
                oRootWObj = oUIItm.SourceVeltaNoObject.RootWorkObject
            End If
        Next
        If oRootWObj Is Nothing Then
            Exit Sub
        End If
        'Here we display the explorer with list of pins to look for in order to create pin-out block
        Dim oQueryConnectorPins As VeltaNoExplorerQuery = Nothing
        If oRootWObj.ExplorerQueries(Nothing).ContainsKey("Unrepresented pin-out blocks") Then
            oQueryConnectorPins = oRootWObj.ExplorerQueries(Nothing)("Unrepresented pin-out blocks")
        End If
        Dim ConnectorPins As List(Of VeltaNoObject) = Me.ShowExplorer(oRootWObj, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.ExplorerView,
                                                                      ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial,
                                                                      "", oQueryConnectorPins, True, "", False, False, False, False)
        If ConnectorPins Is Nothing OrElse ConnectorPins.Count = 0 Then
            Exit Sub
        End If
        ' A fresh dictionary discards any blocks still queued by an earlier command.
        Me.ElementsToLayout = New VeltaNoDictionary
        For Each oPin As ElviNo.VeltaNoObject In ConnectorPins
            Dim oPinOut As VeltaNoLayoutBlock = TryCast(oPin, VeltaNoLayoutBlock)
            If oPinOut.PinOutBlock = True Then
                Me.ElementsToLayout.Add(oPinOut, "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Routes the command to InsertLayoutRepresentation with its flag set to False.
    ''' </summary>
    Private Sub InsertLayoutRepresentationOnCurrentSheet()
        Me.InsertLayoutRepresentation(False)
    End Sub

    ''' <summary>
    ''' After a Yes/No confirmation, every opened work object resets the text positions of its
    ''' connections that use the selected library connection. Any answer other than Yes leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub ResetConnectiontextPositionBasedOnSelectedLibraryConnection()
        Dim oLibConnection As VeltaNoConnection = Me.GetSingleSelectedConnectionFromLibrary()
        If oLibConnection Is Nothing Then
            Exit Sub
        End If
        Dim ResultOfQuestion As DialogResult = Me.ShowMessage("All texts on <Strong>" & oLibConnection.Name & "</Strong> " &
                                                              "connections used in opened elements will be reset " &
                                                              "to their default position." & "<br><br>" &
                                                              "Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If ResultOfQuestion <> Windows.Forms.DialogResult.Yes Then
            Exit Sub
        End If
        Dim oActiveWorkObject As VeltaNoWorkObject
        ' The DirectCast expects every entry of OpenedWorkObjects to be a VeltaNoWorkObject.
        For Each ObjectToApply As VeltaNoBaseObject In VeltaNoGlobalStuff.Session.OpenedWorkObjects(Nothing).List
            oActiveWorkObject = DirectCast(ObjectToApply, VeltaNoWorkObject)
            oActiveWorkObject.ResetConnectiontextPositions(oLibConnection)
        Next
    End Sub

    ''' <summary>
    ''' Builds a wiring pin-out table for a component. A view is opened on the target's "Wiring
    ''' pin-out table" query, its first executed query is inserted as a list block, and that block
    ''' is recorded as the session's instant view being inserted. The target must be a subclass of
    ''' "Component".
    ''' </summary>
    Private Sub InsertPinOutTableFromSelectedBlock()
        Dim oWorkBlock As VeltaNoWorkBlock = Me.GetSelectedWorkBlock()
        Dim oWorkObject As VeltaNoWorkObject = Me.GetSelectedWorkObject()
        Dim ObjectToApply As VeltaNoWorkObject = Nothing
        ' Select Case True checks the cases in order. A selected work block with a represented
        ' object therefore wins, even when a work object is also selected.
        Select Case True
            Case oWorkBlock IsNot Nothing AndAlso oWorkBlock.RepresentedWorkObject IsNot Nothing
                ObjectToApply = oWorkBlock.RepresentedWorkObject
            Case oWorkObject IsNot Nothing
                ObjectToApply = oWorkObject
        End Select
        If ObjectToApply Is Nothing OrElse ObjectToApply.Class Is Nothing Then
            Exit Sub
        End If
        If ObjectToApply.Class.IsSubClassOf("Component", True) = False Then
            Exit Sub
        End If
        Try
            If ObjectToApply.ExplorerQueries(Nothing).ContainsKey("Wiring pin-out table") = False Then
                Exit Sub
            End If
            Dim WiresPinOutTableQuery As VeltaNoExplorerQuery = ObjectToApply.ExplorerQueries(Nothing)("Wiring pin-out table")
            Dim oView As VeltaNoView = Me.MainEditorContainer.ViewTray.AddView(ObjectToApply, WiresPinOutTableQuery, True, False, True)
            ' The table's own view shows no drawing, so that the sheet (which may hold the
            ' component's symbol) opens in a view of its own: this one is closed when the table is pasted.
            oView.GraphicalDisplayShown = False

            Dim oListBlock As VeltaNoGridRowExecutedQuery = Nothing
            ' When the root row has no executed query, oListBlock stays Nothing and
            ' InsertListBlock is called with Nothing.
            If oView.TreeView.RootRow.ExecutedQueries.Count > 0 Then
                ' Shown, the query builds its rows, whose cells make the columns the table is made of.
                oView.TreeView.RootRow.SubRowsExpanded = True
                oListBlock = oView.TreeView.RootRow.ExecutedQueries.Item(0)
            End If
            Me.InsertListBlock(oListBlock)
            VeltaNoGlobalStuff.Session.InstantViewBeingInserted = oListBlock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Moves to the tab after the active one in its parent tray. A missing tab or tray, or any
    ''' exception, leaves the display as it was.
    ''' </summary>
    Private Sub DisplayNextTab()
        Try
            Dim oTab As VeltaNoViewTab = Me.MainEditorContainer.ViewTray.ViewTabTray.ActiveTab()
            If oTab Is Nothing Then
                Exit Sub
            End If
            If oTab.ParentTabTray Is Nothing Then
                Exit Sub
            End If
            oTab.ParentTabTray.ActivateNextTab()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors DisplayNextTab but calls GetPreviousTab with True instead of an activate method.
    ''' </summary>
    Private Sub DisplayPreviousTab()
        Try
            Dim oTab As VeltaNoViewTab = Me.MainEditorContainer.ViewTray.ViewTabTray.ActiveTab()
            If oTab Is Nothing Then
                Exit Sub
            End If
            If oTab.ParentTabTray Is Nothing Then
                Exit Sub
            End If
            oTab.ParentTabTray.GetPreviousTab(True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses two pickers: the user picks a class from the environment's "Work field class list",
    ''' then a part from that class's "Catalogue". The chosen part's first child layout is queued
    ''' alone in ElementsToLayout for placement.
    ''' </summary>
    Private Sub LayoutPartFromCatalogue()
        Try
            ' Unlike the ContainsKey checks elsewhere, the queries here are read directly. Any
            ' exception, including one from the lookup, ends the command silently inside the Try.
            Dim oQuery As VeltaNoExplorerQuery = VeltaNoGlobalStuff.Session.Environment(True).ExplorerQueries(Nothing)("Work field class list")
            Dim ListView As List(Of VeltaNoObject) = Me.ShowExplorer(VeltaNoGlobalStuff.Session.Environment(True), ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.Workflow,
                                                                ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial, "", oQuery, True, "", False, False, False, False)
            If ListView Is Nothing OrElse ListView.Count = 0 Then
                Exit Sub
            End If
            Dim oClass As VeltaNoClass = TryCast(ListView(0), VeltaNoClass)
            If oClass Is Nothing Then
                Exit Sub
            End If
            oQuery = oClass.ExplorerQueries(Nothing)("Catalogue")
            ListView = Me.ShowExplorer(oClass, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.ExplorerView,
                                       ElviNo.VeltaNoInterfaces.TreeViewSetups.UsageComponent, "", oQuery, True, "", False, False, False, False)
            If ListView Is Nothing OrElse ListView.Count = 0 Then
                Exit Sub
            End If
            Dim CatalogueObject As VeltaNoWorkObject = TryCast(ListView(0), VeltaNoWorkObject)
            If CatalogueObject Is Nothing Then
                Exit Sub
            End If
            ' A part without any child layout is the only case here that gets a message.
            If CatalogueObject.ChildrenLayouts.Count = 0 Then
                ShowMessage("The selected part does not have a layout view defined.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            Dim oLayout As VeltaNoLayoutBlock = TryCast(CatalogueObject.ChildrenLayouts.List(0), VeltaNoLayoutBlock)
            If oLayout Is Nothing Then
                Exit Sub
            End If
            Me.ElementsToLayout = New VeltaNoDictionary
            Me.ElementsToLayout.Add(oLayout, "")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Flips the session flag first, so that SetOptionViewDisplay applies the new value.
    ''' </summary>
    Private Sub ShowOrHideOptionView()
        VeltaNoGlobalStuff.Session.OptionTreeViewDisplayed = Not VeltaNoGlobalStuff.Session.OptionTreeViewDisplayed
        Me.MainEditorContainer.SetOptionViewDisplay()
    End Sub

    ''' <summary>
    ''' Only flips the session flag; nothing here refreshes a view.
    ''' </summary>
    Private Sub ShowOrHideForcedNC()
        VeltaNoGlobalStuff.Session.ShowTerminalForcedNC = Not VeltaNoGlobalStuff.Session.ShowTerminalForcedNC
    End Sub

    ''' <summary>
    ''' The user picks terminals of the selected block's represented work object through the
    ''' "Terminals per channels" query. Ports already linked to a connection point are reported, one
    ''' message each, and skipped. The connection port groups of the remaining ports are then added
    ''' to the block as channels.
    ''' </summary>
    Private Sub AddChannelsToBlock()
        Try
            Dim oWorkBlock As VeltaNoWorkBlock = Me.GetSelectedWorkBlock
            If oWorkBlock Is Nothing OrElse oWorkBlock.RepresentedWorkObject Is Nothing Then
                Exit Sub
            End If
            Dim oQuery As VeltaNoExplorerQuery = oWorkBlock.RepresentedWorkObject.ExplorerQueries(Nothing)("Terminals per channels")
            Dim ListView As List(Of VeltaNoObject) = Me.ShowExplorer(oWorkBlock.RepresentedWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.Workflow,
                                        VeltaNoInterfaces.TreeViewSetups.Partial, "", oQuery, True, "", False, False, False, False)
            If ListView Is Nothing OrElse ListView.Count = 0 Then
                Exit Sub
            End If
            '--Here we get the list of connection ports that are selected
            Dim oConnector As VeltaNoDictionary = New VeltaNoDictionary
            ' Picked objects that are not connection ports are ignored.
            For Each oObjctToRemove As VeltaNoObject In ListView
                Dim oConnectionPort As VeltaNoConnectionPort = TryCast(oObjctToRemove, VeltaNoConnectionPort)
                If oConnectionPort IsNot Nothing Then
                    If oConnectionPort.LinkedConnectionPoint IsNot Nothing Then
                        VeltaNoGlobalStuff.Session.ShowMessage("The terminal " & oConnectionPort.DisplayedLabel(False) & " is already represented on the schematics.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        oConnector.Add(oConnectionPort, "")
                    End If
                End If
            Next
            ' Ports without an associated group add nothing. The work block receives groups, not
            ' individual ports.
            Dim oGroups As New VeltaNoDictionary
            For Each oConnectionPort As VeltaNoConnectionPort In oConnector.List
                If oConnectionPort.AssociatedConnectionPortGroup IsNot Nothing Then
                    oGroups.Add(oConnectionPort.AssociatedConnectionPortGroup, "")
                End If
            Next
            oWorkBlock.AddChannelsToWorkBlock(oGroups, True)

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Asks the session for a catalogue part, loads that part's file as a work object, and opens
    ''' the first loaded work object in a new view.
    ''' </summary>
    Private Sub OpenCataloguePart()
        Try
            Dim CatalogueObject As VeltaNoWorkObject = VeltaNoGlobalStuff.Session.AddFromCatalogue()
            If CatalogueObject Is Nothing Then
                Exit Sub
            End If
            Dim WorkObjects As List(Of VeltaNoObject) = VeltaNoGlobalStuff.Session.LoadWorkObject(CatalogueObject.GetFullFilePath(Nothing), True, Nothing)
            If WorkObjects Is Nothing OrElse WorkObjects.Count = 0 Then
                Exit Sub
            End If
            Dim WorkObjectInstance As VeltaNoWorkObject = TryCast(WorkObjects(0), VeltaNoWorkObject)
            If WorkObjectInstance Is Nothing Then
                Exit Sub
            End If
            Dim oView As VeltaNoView = MainEditorContainer.ViewTray.AddView(WorkObjectInstance, Nothing, True, False, False)
            oView.Refresh()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the same class picker as LayoutPartFromCatalogue. Instead of picking a part, it opens
    ''' the chosen class's "Catalogue" query as a view.
    ''' </summary>
    Private Sub BrowseClassCatalogue()

        Try
            Dim oEnvironment As VeltaNoEnvironment = VeltaNoGlobalStuff.Session.Environment(True)
            If oEnvironment Is Nothing Then
                Exit Sub
            End If
            Dim oQuery As VeltaNoExplorerQuery = oEnvironment.ExplorerQueries(Nothing)("Work field class list")
            Dim ListView As List(Of VeltaNoObject) = Me.ShowExplorer(oEnvironment, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.Workflow,
                                                                    ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial, "", oQuery, True, "", False, False, False, False)
            If ListView Is Nothing OrElse ListView.Count = 0 Then
                Exit Sub
            End If
            Dim oClass As VeltaNoClass = TryCast(ListView(0), VeltaNoClass)
            If oClass Is Nothing Then
                Exit Sub
            End If
            oQuery = oClass.ExplorerQueries(Nothing)("Catalogue")
            MainEditorContainer.ViewTray.AddView(oClass, oQuery, True, False, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' SetupResult is read once the modal dialog closes, whichever way it was closed.
    ''' </summary>
    Private Sub RunQuickSetup()
        Dim SetupForm As VeltaNoQuickSetupForm = New VeltaNoQuickSetupForm()
        SetupForm.ShowDialog()
        Me.ApplyQuickSetupResults(SetupForm.SetupResult, True)
    End Sub

    ''' <summary>
    ''' The import process gets an empty path and False. A view opens only if the process produced
    ''' an imported graphical block.
    ''' </summary>
    Private Sub ImportDwgOrDxf()
        Dim oImportThrd As New VeltaNoDWGImportThreadingProcess("", False)
        If oImportThrd.ImportedGraphicalBlock IsNot Nothing Then
            Me.MainEditorContainer.ViewTray.AddView(oImportThrd.ImportedGraphicalBlock, True)
        End If
    End Sub

    ''' <summary>
    ''' With one selected pin, the user picks its partner from the "Connector pins" of the same
    ''' connector. With two selected pins, they are swapped directly, but only if both belong to the
    ''' same connector.
    ''' </summary>
    Private Sub SwapConnectorPins()
        Dim oPinsToswap As VeltaNoDictionary = Me.GetSelectedConnectorPinsToSwap()
        If oPinsToswap.Count = 0 Then
            Exit Sub
        End If
        Select Case True
            Case oPinsToswap.Count = 1
                Dim oPinToswap As VeltaNoConnectorPin = DirectCast(oPinsToswap.List(0), VeltaNoConnectorPin)
                Dim ParentConnector As VeltaNoConnector = oPinToswap.ParentConnector
                If ParentConnector Is Nothing Then
                    Exit Sub
                End If
                Dim oQuery As VeltaNoExplorerQuery = ParentConnector.ExplorerQueries(Nothing)("Connector pins")
                Dim ListView As List(Of VeltaNoObject) = Me.ShowExplorer(ParentConnector, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.ExplorerView,
                                                                        ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial, "", oQuery, True, "", False, False, False, False)
                If ListView Is Nothing OrElse ListView.Count = 0 Then
                    Exit Sub
                End If
                Dim SecondPin As VeltaNoConnectorPin = TryCast(ListView(0), ElviNo.VeltaNoConnectorPin)
                If SecondPin Is Nothing Then
                    Exit Sub
                End If
                ParentConnector.SwapPins(oPinToswap, SecondPin)
            Case oPinsToswap.Count = 2
                Dim FirstConnectorPin As VeltaNoConnectorPin = DirectCast(oPinsToswap.List(0), VeltaNoConnectorPin)
                Dim ParentConnector As VeltaNoConnector = FirstConnectorPin.ParentConnector
                If ParentConnector Is Nothing Then
                    Exit Sub
                End If
                Dim SecondConnectorPin As VeltaNoConnectorPin = DirectCast(oPinsToswap.List(1), VeltaNoConnectorPin)
                ' For example, one pin on connector X and one on connector Y fail this check, and
                ' nothing is swapped.
                If SecondConnectorPin.ParentConnector Is Nothing OrElse SecondConnectorPin.ParentConnector IsNot ParentConnector Then
                    Exit Sub
                End If
                'Here we seem to be able to swap pins.
                ParentConnector.SwapPins(FirstConnectorPin, SecondConnectorPin)
        End Select
    End Sub

    ''' <summary>
    ''' Works like SwapConnectorPins but for wires. Here the cables are compared at their topmost
    ''' cable, not at the direct parent.
    ''' </summary>
    Private Sub SwapCableWires()
        Dim oWiresToswap As VeltaNoDictionary = Me.GetSelectedCableWiresToSwap()
        If oWiresToswap.Count = 0 Then
            Exit Sub
        End If
        Select Case True
            Case oWiresToswap.Count = 1
                Dim oWireToswap As VeltaNoWire = DirectCast(oWiresToswap.List(0), VeltaNoWire)
                ' The picker lists the wires of the topmost cable, so the partner can come from
                ' any sub-cable under it.
                Dim ParentCable As VeltaNoCable = oWireToswap.ParentCable.TopMostCable
                If ParentCable Is Nothing Then
                    Exit Sub
                End If
                Dim oQuery As VeltaNoExplorerQuery = ParentCable.ExplorerQueries(Nothing)("Wires")
                Dim ListView As List(Of VeltaNoObject) = Me.ShowExplorer(ParentCable, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.ExplorerView,
                                                                        ElviNo.VeltaNoInterfaces.TreeViewSetups.Partial, "", oQuery, True, "", False, False, False, False)
                If ListView Is Nothing OrElse ListView.Count = 0 Then
                    Exit Sub
                End If
                Dim SecondWire As ElviNo.VeltaNoWire = TryCast(ListView(0), ElviNo.VeltaNoWire)
                If SecondWire Is Nothing Then
                    Exit Sub
                End If
                ParentCable.TopMostCable.SwapWires(oWireToswap, SecondWire)
            Case oWiresToswap.Count = 2
                Dim oFirstWire As ElviNo.VeltaNoWire = DirectCast(oWiresToswap.List(0), ElviNo.VeltaNoWire)
                Dim ParentCable As ElviNo.VeltaNoCable = oFirstWire.ParentCable
                If ParentCable Is Nothing Then
                    Exit Sub
                End If
                Dim oSECONDWire As ElviNo.VeltaNoWire = DirectCast(oWiresToswap.List(1), ElviNo.VeltaNoWire)
                ' For example, wires in sub-cables B1 and B2 of top cable A both resolve to A, so
                ' they may be swapped.
                If oSECONDWire.ParentCable Is Nothing OrElse oSECONDWire.ParentCable.TopMostCable IsNot ParentCable.TopMostCable Then
                    Exit Sub
                End If
                'Here we seem to be able to swap wires.
                ParentCable.TopMostCable.SwapWires(oFirstWire, oSECONDWire)
        End Select
    End Sub
    ''' <summary>
    ''' Collects the pins to swap. A graphical connector pin adds the physical pin it represents, a
    ''' physical pin adds itself, and other items add nothing. More than two selected items return
    ''' an empty dictionary, so the swap commands do nothing. For example, two selected graphical
    ''' pins give their two represented pins.
    ''' </summary>
    Private Function GetSelectedConnectorPinsToSwap() As VeltaNoDictionary
        Dim oConnectedPorts As New VeltaNoDictionary
        If Me.SelectedVeltaNoUIItems.Count > 2 Then
            Return oConnectedPorts
        End If
        For Each oItm As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In Me.SelectedVeltaNoUIItems.InnerList
            Dim oConnectorPin As VeltaNoGraphicalConnectorPin = TryCast(oItm.SourceVeltaNoObject, VeltaNoGraphicalConnectorPin)
            Dim oPhysicalPort As VeltaNoConnectorPin = TryCast(oItm.SourceVeltaNoObject, VeltaNoConnectorPin)
            Select Case True
                Case oConnectorPin IsNot Nothing AndAlso oConnectorPin.RepresentedPin IsNot Nothing
                    oConnectedPorts.Add(oConnectorPin.RepresentedPin, "")
                Case oPhysicalPort IsNot Nothing
                    oConnectedPorts.Add(oPhysicalPort, "")
            End Select
        Next
        Return oConnectedPorts
    End Function

End Class
