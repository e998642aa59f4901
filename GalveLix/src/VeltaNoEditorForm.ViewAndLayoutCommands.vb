' Commands that open views and layouts, or change editor state, based on the current selection.
' Most of them read SelectedVeltaNoUIItems and cast the first item's SourceVeltaNoObject to a
' model type. They then look up a named explorer query on that object and pass both to
' MainEditorContainer.ViewTray.AddView. Several commands fill state on the form that later steps
' read: ElementsToLayout (filled only while it is Nothing), GraphicalObjectsToImplement and
' SourceFormatPainterGraphicalObject. The layer-switching commands call SetRibbon before
' SetToIdle, so the ribbon reflects the new active layer before the editor goes idle.
Imports WW.Cad.Model


Partial Public Class VeltaNoEditorForm
    Inherits GalveLix.VeltaNoForm
    Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor


#Region "Special cases"
    ''' <summary>
    ''' Moves every graphical object on the active layout's current layer onto another layout. The
    ''' target layout is picked in an explorer driven by the "Location layouts" query of the root
    ''' work object's class. If the user picks nothing, picks a non-layout, or picks the active
    ''' layout itself, the method returns before anything is cut, so the source layout stays
    ''' untouched.
    ''' </summary>
    Private Sub TransferOnOtherLayout() '<<========================================================================Special case <<======================================================================== 
        If MainEditorContainer.ViewTray.ActiveView Is Nothing Then Exit Sub
        Dim ActiveLayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(MainEditorContainer.ViewTray.ActiveView.RootObject, ElviNo.VeltaNoLayoutBlock)
        If ActiveLayoutBlock Is Nothing Then Exit Sub
        ' The query is looked up by its display name, so renaming the query in the class
        ' definition breaks this lookup.
        Dim QueryToUse As ElviNo.VeltaNoExplorerQuery = ActiveLayoutBlock.RootWorkObject.Class.AllClassQueries()("Location layouts")
        Dim ListOfSelectedVeltaNoObjects As List(Of ElviNo.VeltaNoObject) = ShowExplorer(ActiveLayoutBlock.RootWorkObject, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.Integrated, ElviNo.VeltaNoInterfaces.TreeViewSetups.OnlyCurrentQuery, , QueryToUse, True, , , )
        If ListOfSelectedVeltaNoObjects Is Nothing OrElse ListOfSelectedVeltaNoObjects.Count = 0 Then Exit Sub
        ' Only the first object chosen in the explorer is used as the target, even if the user
        ' selected several.
        Dim OtherLayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(ListOfSelectedVeltaNoObjects(0), ElviNo.VeltaNoLayoutBlock)
        If OtherLayoutBlock Is Nothing Then Exit Sub
        If OtherLayoutBlock Is ActiveLayoutBlock Then Exit Sub
        ' The clipboard is emptied first so that the paste below carries only the objects cut in
        ' the loop, not whatever was copied earlier.
        ElviNo.VeltaNoGlobalStuff.Session.ClipBoard.Clear()
        For Each obj As ElviNo.VeltaNoGraphicalObject In ActiveLayoutBlock.CurrentLayer.AssociatedGraphicalObjects.List
            obj.Cut(False, True, True)
        Next
        ' Pasting into the other layout completes the transfer; the cut objects exist only on the
        ' session clipboard between the loop and this call.
        Dim RootGraphicalObjects As List(Of ElviNo.VeltaNoObject) = OtherLayoutBlock.Paste(True, False, False)
    End Sub
#End Region




    ''' <summary>
    ''' Works on the single graphical IO returned by GetSelectedGraphicalIO and generates its IO
    ''' from the library currently open in the library editor.
    ''' </summary>
    Private Sub AssignIOToSingleChannel()
        Dim module1 As ElviNo.VeltaNoGraphicalIO = GetSelectedGraphicalIO()
        If module1 Is Nothing Then Exit Sub
        module1.AssignAndGenerateIO(MainEditorContainer.LibraryEditor.CurrentLibrary)
    End Sub
    ''' <summary>
    ''' Every selected item whose source is a work block gets its commons inserted; items of any
    ''' other type are skipped silently.
    ''' </summary>
    Private Sub AutoInsertPLCCommons()
        For Each Element As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim WorkBlock As ElviNo.VeltaNoWorkBlock = TryCast(Element.SourceVeltaNoObject, ElviNo.VeltaNoWorkBlock)
            If WorkBlock IsNot Nothing Then WorkBlock.AutoInsertCommons(MainEditorContainer.LibraryEditor.CurrentLibrary)
        Next
    End Sub
    ''' <summary>
    ''' Only the first selected item is considered; when its source is not a work block the command
    ''' does nothing.
    ''' </summary>
    Private Sub AssignIOsToModule()
        Dim WorkBlock As ElviNo.VeltaNoWorkBlock = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoWorkBlock)
        If WorkBlock IsNot Nothing Then WorkBlock.AssignIOsToModule(MainEditorContainer.LibraryEditor.CurrentLibrary, Nothing)
    End Sub
    ''' <summary>
    ''' The type of the first selected item decides which connector table opens: a graphical
    ''' connector pin, then a work block, then a connector, in that order of priority.
    ''' </summary>
    Private Sub OpenConnectorTableView()
        If SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        Dim GraphicalConnectorPin As ElviNo.VeltaNoGraphicalConnectorPin = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoGraphicalConnectorPin)
        Dim WorkBlock As ElviNo.VeltaNoWorkBlock = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoWorkBlock)
        Dim Connector As ElviNo.VeltaNoConnector = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoConnector)
        ' Select Case True runs the first Case whose expression is True. Because Is and = share
        ' one precedence and evaluate left to right, "X Is Nothing = False" reads as (X Is
        ' Nothing) = False, that is X IsNot Nothing.
        Select Case True
            Case GraphicalConnectorPin Is Nothing = False
                If GraphicalConnectorPin Is Nothing Then Exit Sub
                If GraphicalConnectorPin.RepresentedPin Is Nothing Then Exit Sub
                Dim Pins As New ElviNo.VeltaNoDictionary
                ' Collects the represented pin of every selected graphical connector pin that
                ' belongs to a connector, so all of them can be highlighted in the table, not just
                ' the first.
                For Each UI As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                    GraphicalConnectorPin = TryCast(UI.SourceVeltaNoObject, ElviNo.VeltaNoGraphicalConnectorPin)
                    If GraphicalConnectorPin IsNot Nothing Then
                        If GraphicalConnectorPin.RepresentedPin IsNot Nothing Then
                            If GraphicalConnectorPin.RepresentedPin.ParentConnector IsNot Nothing Then Pins.Add(GraphicalConnectorPin.RepresentedPin, "")
                        End If
                    End If
                Next
                ' After the loop GraphicalConnectorPin holds the cast of the last selected item,
                ' so the table opened is the parent connector of that item's pin.
                Connector = GraphicalConnectorPin.RepresentedPin.ParentConnector
                If Connector Is Nothing Then Exit Sub
                Dim QueryToUse As ElviNo.VeltaNoExplorerQuery = Connector.ExplorerQueries()("Connector table")
                Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(Connector, QueryToUse, True, False)
                ' Selects the collected pins as rows in the new view's tree, so the user lands on
                ' the pins they had picked in the drawing.
                view.TreeView.MakeSureObjectsAreSelected(Pins)
            Case WorkBlock Is Nothing = False
                If WorkBlock.RepresentedWorkObject Is Nothing Then Exit Sub
                ' A work block opens a table only when the object it represents is itself a
                ' connector; other work blocks are ignored.
                Connector = TryCast(WorkBlock.RepresentedWorkObject, ElviNo.VeltaNoConnector)
                If Connector IsNot Nothing Then
                    Dim QueryToUse2 As ElviNo.VeltaNoExplorerQuery = Connector.ExplorerQueries()("Connector table")
                    Dim view2 As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(Connector, QueryToUse2, True, False)
                End If
            Case Connector Is Nothing = False
                Dim QueryToUse2 As ElviNo.VeltaNoExplorerQuery = Connector.ExplorerQueries()("Connector table")
                Dim view2 As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(Connector, QueryToUse2, True, False)
        End Select
    End Sub
    ''' <summary>
    ''' Opens terminal strip views either for a strip passed in or for the selection. The selection
    ''' count is checked first, so even an explicit SourceTerminalStrip opens nothing while the
    ''' selection is empty.
    ''' </summary>
    Public Sub OpenTerminalStripView(Optional ByVal SourceTerminalStrip As ElviNo.VeltaNoTerminalStrip = Nothing)
        If SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        Dim GraphicalTerminalJunction As ElviNo.VeltaNoGraphicalTerminalJunction = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoGraphicalTerminalJunction)
        Dim TerminalStripListHeader As ElviNo.VeltaNoTerminalStripListHeader = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoTerminalStripListHeader)
        Dim ConnectionPointBlock As ElviNo.VeltaNoConnectionPointBlock = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoConnectionPointBlock)
        Select Case True
            Case SourceTerminalStrip Is Nothing = False
                Dim TerminalQuery As ElviNo.VeltaNoExplorerQuery = Nothing
                Select Case True
                    ' Strips with stacked terminals use the "Stacked terminal view" query and all
                    ' others use "Single level view"; each branch below repeats this same choice.
                    Case SourceTerminalStrip.HasStackedTerminals = True
                        TerminalQuery = SourceTerminalStrip.ExplorerQueries()("Stacked terminal view")
                    Case Else
                        TerminalQuery = SourceTerminalStrip.ExplorerQueries()("Single level view")
                End Select
                Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(SourceTerminalStrip, TerminalQuery, True, False)
            Case GraphicalTerminalJunction Is Nothing = False
                If GraphicalTerminalJunction.RepresentedJunction Is Nothing Then Exit Sub
                Dim TerminalStrips As New ElviNo.VeltaNoDictionary
                Dim Junctions As New ElviNo.VeltaNoDictionary
                ' For every selected graphical terminal junction with a parent terminal, the
                ' junction goes into Junctions and its parent terminal into TerminalStrips.
                ' Despite its name, TerminalStrips holds terminals here.
                For Each UI As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                    Dim SelectedGraphicalJunction As ElviNo.VeltaNoGraphicalTerminalJunction = TryCast(UI.SourceVeltaNoObject, ElviNo.VeltaNoGraphicalTerminalJunction)
                    If SelectedGraphicalJunction IsNot Nothing Then
                        Dim ThisJunction As ElviNo.VeltaNoTerminalJunction = SelectedGraphicalJunction.GetRepresentedJunction
                        If ThisJunction IsNot Nothing Then
                            If ThisJunction.ParentTerminal IsNot Nothing Then
                                Junctions.Add(ThisJunction, "")
                                TerminalStrips.Add(ThisJunction.ParentTerminal, "")
                            End If
                        End If
                    End If
                Next
                ' The strip to open comes from the first selected junction only; junctions
                ' selected on other strips are still collected but their strip is not opened.
                Dim TerminalStripToUse As ElviNo.VeltaNoTerminalStrip = GraphicalTerminalJunction.RepresentedJunction.ParentTerminalStrip
                If TerminalStripToUse Is Nothing Then Exit Sub
                Dim Query As ElviNo.VeltaNoExplorerQuery = Nothing
                Dim JunctionsAndTerminalsToSelect As ElviNo.VeltaNoDictionary = Nothing
                ' A stacked view highlights the individual junctions, while a single-level view
                ' highlights the parent terminals, because each row there stands for a whole
                ' terminal.
                Select Case True
                    Case TerminalStripToUse.HasStackedTerminals = True
                        Query = TerminalStripToUse.ExplorerQueries()("Stacked terminal view")
                        JunctionsAndTerminalsToSelect = Junctions
                    Case Else
                        Query = TerminalStripToUse.ExplorerQueries()("Single level view")
                        JunctionsAndTerminalsToSelect = TerminalStrips
                End Select
                Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(TerminalStripToUse, Query, True, False, True)
                ' The editor selection is cleared before rows are selected in the new view, so the
                ' drawing selection and the tree selection do not both stay active.
                Me.SelectedVeltaNoUIItems.Clear()
                view.TreeView.MakeSureObjectsAreSelected(JunctionsAndTerminalsToSelect)
            Case TerminalStripListHeader Is Nothing = False
                Dim TerminalStrips As New ElviNo.VeltaNoDictionary
                ' Every selected list header whose represented work object is a terminal strip
                ' contributes that strip. One view is then opened per strip, each with its own
                ' stacked or single-level query.
                For Each UI As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                    Dim TerminalStripsListHeaderToUse As ElviNo.VeltaNoTerminalStripListHeader = TryCast(UI.SourceVeltaNoObject, ElviNo.VeltaNoTerminalStripListHeader)
                    If TerminalStripsListHeaderToUse Is Nothing Then Continue For
                    Dim TerminalStripToUse As ElviNo.VeltaNoTerminalStrip = TryCast(TerminalStripsListHeaderToUse.RepresentedWorkObject, ElviNo.VeltaNoTerminalStrip)
                    If TerminalStripToUse IsNot Nothing Then TerminalStrips.Add(TerminalStripsListHeaderToUse.RepresentedWorkObject)
                Next
                For Each TerminalStripToUse As ElviNo.VeltaNoTerminalStrip In TerminalStrips.List
                    Dim Query As ElviNo.VeltaNoExplorerQuery = Nothing
                    Select Case True
                        Case TerminalStripToUse.HasStackedTerminals = True
                            Query = TerminalStripToUse.ExplorerQueries()("Stacked terminal view")
                        Case Else
                            Query = TerminalStripToUse.ExplorerQueries()("Single level view")
                    End Select
                    Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(TerminalStripToUse, Query, True, False)
                Next
            Case ConnectionPointBlock Is Nothing = False
                If ConnectionPointBlock.RepresentedTerminalJunction Is Nothing Then Exit Sub
                Dim TerminalStrips As New ElviNo.VeltaNoDictionary
                Dim Junctions As New ElviNo.VeltaNoDictionary
                ' Works like the junction branch, but skips a junction whose ID is already in
                ' Junctions. This keeps two connection point blocks that represent one junction
                ' from adding it twice.
                For Each UI As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                    Dim SelectedConnectionPointBlock As ElviNo.VeltaNoConnectionPointBlock = TryCast(UI.SourceVeltaNoObject, ElviNo.VeltaNoConnectionPointBlock)
                    If SelectedConnectionPointBlock IsNot Nothing Then
                        If SelectedConnectionPointBlock.RepresentedTerminalJunction IsNot Nothing Then
                            If Junctions.ContainsKey(SelectedConnectionPointBlock.RepresentedTerminalJunction.ID) = False Then
                                Junctions.Add(SelectedConnectionPointBlock.RepresentedTerminalJunction, "")
                                If SelectedConnectionPointBlock.RepresentedTerminalJunction.ParentTerminal IsNot Nothing Then TerminalStrips.Add(SelectedConnectionPointBlock.RepresentedTerminalJunction.ParentTerminal)
                            End If
                        End If
                    End If
                Next
                ' As in the junction branch, only the strip of the first selected connection point
                ' block is opened.
                Dim TerminalStripToUse As ElviNo.VeltaNoTerminalStrip = ConnectionPointBlock.RepresentedTerminalJunction.ParentTerminalStrip
                If TerminalStripToUse Is Nothing Then Exit Sub
                Dim Query As ElviNo.VeltaNoExplorerQuery = Nothing
                Dim JunctionsAndTerminalsToSelect As ElviNo.VeltaNoDictionary = Nothing
                Select Case True
                    Case TerminalStripToUse.HasStackedTerminals = True
                        Query = TerminalStripToUse.ExplorerQueries()("Stacked terminal view")
                        JunctionsAndTerminalsToSelect = Junctions
                    Case Else
                        Query = TerminalStripToUse.ExplorerQueries()("Single level view")
                        JunctionsAndTerminalsToSelect = TerminalStrips
                End Select
                Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(TerminalStripToUse, Query, True, False, True)
                Me.SelectedVeltaNoUIItems.Clear()
                view.TreeView.MakeSureObjectsAreSelected(JunctionsAndTerminalsToSelect)
        End Select
    End Sub
    ''' <summary>
    ''' Opens the "Wires" query of the cable returned by GetSelectedCable; without a selected cable
    ''' nothing happens.
    ''' </summary>
    Private Sub OpenWireListView()
        Dim SelectedCable As ElviNo.VeltaNoCable = GetSelectedCable()
        If SelectedCable Is Nothing Then Exit Sub
        Dim QueryToShow As ElviNo.VeltaNoExplorerQuery = SelectedCable.ExplorerQueries()("Wires")
        Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(SelectedCable, QueryToShow, True, False)
    End Sub
    ''' <summary>
    ''' Needs exactly one selected item that is a work object. A work block is replaced by the work
    ''' object it represents, so layouts are looked up on the represented object rather than on the
    ''' block.
    ''' </summary>
    Private Sub OpenLayoutView()
        If Me.SelectedVeltaNoUIItems.Count <> 1 Then Exit Sub
        Dim workobject As ElviNo.VeltaNoWorkObject = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)
        If workobject Is Nothing Then Exit Sub
        Dim workblock As ElviNo.VeltaNoWorkBlock = TryCast(workobject, ElviNo.VeltaNoWorkBlock)
        If workblock IsNot Nothing Then
            workobject = workblock.RepresentedWorkObject
            If workobject Is Nothing Then Exit Sub
        End If
        ' With exactly one child layout it opens directly. With none or several, for example 0 or
        ' 3, the "Layout" explorer is shown and the first chosen layout block is opened.
        Select Case workobject.ChildrenLayouts.Count
            Case 1
                MainEditorContainer.ViewTray.AddView(DirectCast(workobject.ChildrenLayouts.List(0), ElviNo.VeltaNoLayoutBlock), True)
            Case Else
                Dim QueryToUse As ElviNo.VeltaNoExplorerQuery = workobject.ExplorerQueries()("Layout")
                Dim ListOfSelectedVeltaNoObjects As List(Of ElviNo.VeltaNoObject) = ShowExplorer(workobject, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.Integrated, ElviNo.VeltaNoInterfaces.TreeViewSetups.OnlyCurrentQuery, , QueryToUse, True, , , )
                If ListOfSelectedVeltaNoObjects Is Nothing OrElse ListOfSelectedVeltaNoObjects.Count = 0 Then Exit Sub
                Dim qblock As ElviNo.VeltaNoLayoutBlock = TryCast(ListOfSelectedVeltaNoObjects(0), ElviNo.VeltaNoLayoutBlock)
                If qblock Is Nothing = False Then MainEditorContainer.ViewTray.AddView(qblock, Nothing, False, False, False)
        End Select
    End Sub
    ''' <summary>
    ''' The layout block is read from the root item of the active view's graphical display and
    ''' switched to the Ducting layer, and the ribbon is rebuilt. Unchecking the ribbon item then
    ''' returns the editor to idle.
    ''' </summary>
    Private Sub InitialiseAddWireDuct(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        If IsShownElementLayoutBlock() Then
            Dim LayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(Me.MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject, ElviNo.VeltaNoLayoutBlock)
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Ducting
            Me.SetRibbon()
            If RibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Unchecked Then
                SetToIdle(True)
            Else
                Dim WireDuct As ElviNo.VeltaNoWireDuct = ElviNo.VeltaNoGlobalStuff.Session.CurrentLibrary.LastUsedWireDuct
            End If
        End If
    End Sub
    ''' <summary>
    ''' Follows the same steps as InitialiseAddWireDuct: rails also go on the Ducting layer, and
    ''' unchecking the ribbon item returns the editor to idle.
    ''' </summary>
    Private Sub InitialiseAddRail(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        If IsShownElementLayoutBlock() Then
            Dim LayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(Me.MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject, ElviNo.VeltaNoLayoutBlock)
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Ducting
            Me.SetRibbon()
            If RibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Unchecked Then
                SetToIdle(True)
            Else
                Dim Rail As ElviNo.VeltaNoRail = ElviNo.VeltaNoGlobalStuff.Session.CurrentLibrary.LastUsedRail
            End If
        End If
    End Sub
    ''' <summary>
    ''' Needs exactly one selected layout instance and opens the layout block it is an instance of.
    ''' </summary>
    Private Sub OpenLayoutInView()
        If Me.SelectedVeltaNoUIItems.Count <> 1 Then Exit Sub
        Dim LayoutInstance As ElviNo.VeltaNoLayoutInstance = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoLayoutInstance)
        If LayoutInstance Is Nothing Then Exit Sub
        MainEditorContainer.ViewTray.AddView(LayoutInstance.InstanceOf, True)
    End Sub
    ''' <summary>
    ''' With a layout block shown and a layout instance selected, the instance's layout block is
    ''' switched to the Ducting layer. The user then picks the elements to lay out on it through the
    ''' "Elements to layout" query.
    ''' </summary>
    Private Sub LayoutSubParts()
        If Not IsShownElementLayoutBlock() Then Exit Sub
        If Not IsSelectedElementLayoutInstance() Then Exit Sub
        Dim view As GalveLix.VeltaNoView = TryCast(Me.ActiveView, GalveLix.VeltaNoView)
        If view Is Nothing Then Exit Sub
        Dim li As ElviNo.VeltaNoLayoutInstance = DirectCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoLayoutInstance)
        If li Is Nothing Then Exit Sub
        Dim Element As ElviNo.VeltaNoLayoutBlock = li.InstanceOf
        If Element Is Nothing Then Exit Sub
        Element.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Ducting
        Me.SetRibbon()
        Me.SetToIdle(True)
        ' The explorer is shown only while ElementsToLayout is Nothing; a list already chosen is
        ' kept as it is. An empty or cancelled pick leaves it Nothing, so the next call asks
        ' again.
        If Me.ElementsToLayout Is Nothing Then
            Dim QueryToUse As ElviNo.VeltaNoExplorerQuery = Element.Class.AllClassQueries()("Elements to layout")
            Dim ListOfSelectedVeltaNoObjects As List(Of ElviNo.VeltaNoObject) = ShowExplorer(Element, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.Integrated, ElviNo.VeltaNoInterfaces.TreeViewSetups.OnlyCurrentQuery, , QueryToUse, True,, , , )
            If ListOfSelectedVeltaNoObjects Is Nothing OrElse ListOfSelectedVeltaNoObjects.Count = 0 Then Exit Sub
            Me.ElementsToLayout = New ElviNo.VeltaNoDictionary
            For Each VeltaNoObject As ElviNo.VeltaNoObject In ListOfSelectedVeltaNoObjects
                Dim LayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(VeltaNoObject, ElviNo.VeltaNoLayoutBlock)
                If LayoutBlock IsNot Nothing Then
                    ' Only layout blocks are kept, and the element being laid out is excluded so
                    ' it is never placed inside itself.
                    If LayoutBlock IsNot Element Then Me.ElementsToLayout.Add(LayoutBlock)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Follows the same steps as LayoutSubParts, but the element is the layout block at the root
    ''' row of the active view's tree in the editor form that owns this view, rather than a selected
    ''' instance.
    ''' </summary>
    Private Sub LayoutElement()
        If Not IsShownElementLayoutBlock() Then Exit Sub
        Dim view As GalveLix.VeltaNoView = TryCast(Me.ActiveView, GalveLix.VeltaNoView)
        If view Is Nothing Then Exit Sub
        Dim EditorForm As GalveLix.VeltaNoEditorForm = view.ParentVeltaNoEditorForm
        If EditorForm Is Nothing Then Exit Sub
        Dim LayoutView As GalveLix.VeltaNoView = EditorForm.MainEditorContainer.ViewTray.ActiveView
        If LayoutView Is Nothing Then Exit Sub
        Dim Element As ElviNo.VeltaNoLayoutBlock = TryCast(LayoutView.TreeView.RootRow.SourceVeltaNoObject, ElviNo.VeltaNoLayoutBlock)
        If Element Is Nothing Then Exit Sub
        Element.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Ducting
        Me.SetRibbon()
        Me.SetToIdle(True)
        ' Selecting the root row makes the element being laid out the current selection in the
        ' tree before elements are picked.
        LayoutView.TreeView.RootRow.Selected = True
        If Me.ElementsToLayout Is Nothing Then
            Dim QueryToUse As ElviNo.VeltaNoExplorerQuery = Element.Class.AllClassQueries()("Elements to layout")
            Dim ListOfSelectedVeltaNoObjects As List(Of ElviNo.VeltaNoObject) = ShowExplorer(Element, ElviNo.VeltaNoInterfaces.VeltaNoViewSetups.Integrated, ElviNo.VeltaNoInterfaces.TreeViewSetups.OnlyCurrentQuery, , QueryToUse, True,, , , )
            If ListOfSelectedVeltaNoObjects Is Nothing OrElse ListOfSelectedVeltaNoObjects.Count = 0 Then Exit Sub
            Me.ElementsToLayout = New ElviNo.VeltaNoDictionary
            For Each VeltaNoObject As ElviNo.VeltaNoObject In ListOfSelectedVeltaNoObjects
                Dim LayoutBlock As ElviNo.VeltaNoLayoutBlock = TryCast(VeltaNoObject, ElviNo.VeltaNoLayoutBlock)
                If LayoutBlock IsNot Nothing Then
                    If LayoutBlock IsNot Element Then Me.ElementsToLayout.Add(LayoutBlock)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Checking the ribbon item replaces GraphicalObjectsToImplement with the graphical groupings
    ''' in the current selection, ignoring other item types. Any other status simply empties the
    ''' list.
    ''' </summary>
    Private Sub SetGraphicalObjectToImplement(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case ElviNo.VeltaNoRibbonItem.Statuses.Checked
                GraphicalObjectsToImplement.Clear()
                For Each VeltaNoUIItem As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In Me.SelectedVeltaNoUIItems.InnerList
                    Dim GraphicalGrouping As ElviNo.VeltaNoGraphicalGrouping = TryCast(VeltaNoUIItem.SourceVeltaNoObject, ElviNo.VeltaNoGraphicalGrouping)
                    If GraphicalGrouping IsNot Nothing Then GraphicalObjectsToImplement.Add(GraphicalGrouping)
                Next
            Case Else
                GraphicalObjectsToImplement.Clear()
        End Select
    End Sub
    ''' <summary>
    ''' Unchecking drops the painter source. Otherwise the first selected item becomes the
    ''' source, and the painter starts only if it is a graphical object and the active view is a
    ''' VeltaNoView.
    ''' </summary>
    Private Sub SetFormatPainter(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case ElviNo.VeltaNoRibbonItem.Statuses.Unchecked
                SourceFormatPainterGraphicalObject = Nothing
                Exit Sub
            Case Else
        End Select
        Dim view As GalveLix.VeltaNoView = TryCast(Me.ActiveView, GalveLix.VeltaNoView)
        If view IsNot Nothing Then
            If Me.IsSelectedObjectGraphicalObject() Then
                SourceFormatPainterGraphicalObject = DirectCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoGraphicalObject)
                view.GraphicalDisplay.StartFormatPainter()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The ribbon item is not read here; the only effect is a repaint of the active view, if there
    ''' is one.
    ''' </summary>
    Private Sub DisplayOrHideLargeCursorCross(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then MainEditorContainer.ViewTray.ActiveView.Invalidate()
    End Sub
    ''' <summary>
    ''' The object to open is the argument if given, otherwise the single selected graphical block,
    ''' otherwise the single selected graphical grouping.
    ''' </summary>
    Public Sub OpenSelectedEditableGraphicalObject(Optional ByVal SelectedEditableGraphicalObject As ElviNo.VeltaNoGraphicalObject = Nothing)
        If SelectedEditableGraphicalObject Is Nothing Then SelectedEditableGraphicalObject = GetSelectedGraphicalBlock()
        If SelectedEditableGraphicalObject Is Nothing Then SelectedEditableGraphicalObject = GetSelectedGraphicalGrouping()
        If SelectedEditableGraphicalObject Is Nothing Then Exit Sub
        ' The object is reloaded from its file path as a work object. Only the first loaded object
        ' is opened, and only when it is a graphical object.
        Dim Objects As List(Of ElviNo.VeltaNoObject) = ElviNo.VeltaNoGlobalStuff.Session.LoadWorkObject(SelectedEditableGraphicalObject.GetFullFilePath, False, Nothing)
        If Objects Is Nothing OrElse Objects.Count = 0 Then Exit Sub
        Dim GraphicalObj As ElviNo.VeltaNoGraphicalObject = TryCast(Objects(0), ElviNo.VeltaNoGraphicalObject)
        If GraphicalObj Is Nothing Then Exit Sub
        Dim view As GalveLix.VeltaNoView = MainEditorContainer.ViewTray.AddView(GraphicalObj, True)
        ' The root editor item of the new view is added to the selection, so follow-up commands
        ' act on the opened object.
        Me.AddToSelectedItems(view.GraphicalDisplay.RootGraphicalEditorItem)
    End Sub
    ''' <summary>
    ''' Returns a graphical element only when exactly one item is selected and that UI item is
    ''' itself a VeltaNoGraphicalEditorItem. The getters below check only the type of the source
    ''' object.
    ''' </summary>
    Public Function GetSelectedGraphicalElement() As ElviNo.VeltaNoGraphicalElement
        If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing
        Dim ThisGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGraphicalEditorItem)
        If ThisGraphicalEditorItem Is Nothing Then Return Nothing
        Dim GraphicalElement As ElviNo.VeltaNoGraphicalElement = TryCast(ThisGraphicalEditorItem.SourceVeltaNoObject, ElviNo.VeltaNoGraphicalElement)
        If GraphicalElement IsNot Nothing Then Return GraphicalElement
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing unless exactly one item is selected and its source is a graphical object;
    ''' several selected objects also give Nothing.
    ''' </summary>
    Public Function GetSelectedGraphicalObject() As ElviNo.VeltaNoGraphicalObject
        If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing
        Dim GraphicalObjectToReturn As ElviNo.VeltaNoGraphicalObject = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoGraphicalObject)
        If GraphicalObjectToReturn IsNot Nothing Then Return GraphicalObjectToReturn
        Return Nothing
    End Function
    ''' <summary>
    ''' Follows the same single-selection rule as GetSelectedGraphicalObject, but for graphical
    ''' blocks; OpenSelectedEditableGraphicalObject relies on it as its first fallback.
    ''' </summary>
    Public Function GetSelectedGraphicalBlock() As ElviNo.VeltaNoGraphicalBlock
        If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing
        Dim GraphicalBlockToReturn As ElviNo.VeltaNoGraphicalBlock = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoGraphicalBlock)
        If GraphicalBlockToReturn IsNot Nothing Then Return GraphicalBlockToReturn
        Return Nothing
    End Function
End Class
