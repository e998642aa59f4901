Imports ElviNo

''' <summary>
''' Panel layout: components transferred into a panel's layout view, their position,
''' dimensions and even spacing, rails and wire ducts; run from the editor behind the licence check.
''' </summary>
Public Class PanelLayoutJobsTests

    '''<summary>Answers the next explorer: its rows of these objects selected (Ctrl held from the second), then OK.</summary>
    Private Shared Sub PickInNextExplorer(Fixture As VeltaNoTestSession, ParamArray Sources As VeltaNoObject())
        Fixture.DialogHandler = Function(Dialog)
                                    Dim Explorer As GalveLix.VeltaNoExplorerForm = TryCast(Dialog, GalveLix.VeltaNoExplorerForm)
                                    If Explorer Is Nothing Then Return False
                                    Dim Rows = Sources.Select(Function(Source) VeltaNoTestSession.FindRow(Explorer.MainView.TreeView.RootRow, Source)).ToList
                                    If Rows.Contains(Nothing) Then Return False
                                    Fixture.DialogHandler = Nothing
                                    Rows(0).Selected = True
                                    For Each Row As GalveLix.VeltaNoGridRow In Rows.Skip(1)
                                        Explorer.AddToSelectedItems(Row, True, True)
                                    Next
                                    VeltaNoTestSession.RunRibbonFunction(Explorer, "ValidateSelection")
                                    Return True
                                End Function
    End Sub

    '''<summary>The display's pixel showing a point of the drawing (its scale read from two pixels).</summary>
    Private Shared Function PixelOf(Display As GalveLix.VeltaNoGraphicalDisplay, Target As Point) As Point
        Dim A As Point = Display.RootGraphicalEditorItem.GetScaledMousePosition(New Point(0, 0), False)
        Dim B As Point = Display.RootGraphicalEditorItem.GetScaledMousePosition(New Point(100, 100), False)
        Return New Point(CInt((Target.X - A.X) * 100 / (B.X - A.X)), CInt((Target.Y - A.Y) * 100 / (B.Y - A.Y)))
    End Function

    '''<summary>Press, drag (the control captures the mouse as WinForms does) and release.</summary>
    Private Shared Sub Drag(Display As Control, P0 As Point, P1 As Point)
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, P0.X, P0.Y, 0))
        VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, P0.X, P0.Y, 0))
        Display.Capture = True
        For i = 1 To 4
            VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, P0.X + (P1.X - P0.X) * i \ 4, P0.Y + (P1.Y - P0.Y) * i \ 4, 0))
        Next
        Display.Capture = False
        VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, P1.X, P1.Y, 0))
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A panel as a user makes it: a location with a layout block, two components with a layout
    ''' each, assigned to the location; the panel's layout view opens.
    ''' </summary>
    Private Shared Function MakePanel(Fixture As VeltaNoTestSession, Parts As List(Of VeltaNoLayoutBlock)) As VeltaNoLayoutBlock
        Dim Editor = Fixture.Editor
        Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
        Fixture.SelectInTree(Project)
        VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Location")
        VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|All Locations")
        Dim Location As VeltaNoLocation = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoLocation).Single
        Fixture.SelectRows(Editor.MainEditorContainer.MainView, Location)
        VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Layout block")
        Dim Panel As VeltaNoLayoutBlock = Location.ChildrenLayouts.List.Cast(Of VeltaNoLayoutBlock).Single
        For Count As Integer = 1 To 2
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Component")
        Next
        VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Components")
        Dim Components As VeltaNoObject() = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Where(Function(Child) Child.Class.Name = "Component").ToArray
        For Each Component As VeltaNoWorkObject In Components
            Fixture.SelectInTree(Component)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Layout block")
            Parts.Add(Component.ChildrenLayouts.List.Cast(Of VeltaNoLayoutBlock).Single)
        Next
        Fixture.SelectRows(Editor.MainEditorContainer.MainView, Components)
        PickInNextExplorer(Fixture, Location)
        VeltaNoTestSession.RunRibbonFunction(Editor, "AssignToLocation")
        Assert.True(Components.All(Function(Component) CType(Component, VeltaNoWorkObject).LocatedIn Is Location), String.Join(" | ", Fixture.ClosedWindows))
        Fixture.SelectInTree(Project)
        VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|All Locations")
        Fixture.SelectRows(Editor.MainEditorContainer.MainView, Location)
        VeltaNoTestSession.RunRibbonFunction(Editor, "OpenLayoutView")
        Assert.Same(Panel, Editor.MainEditorContainer.ViewTray.ActiveView.RootObject)
        Return Panel
    End Function

    <Fact>
    Public Sub ComponentsAreTransferredIntoThePanelLayout()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Parts As New List(Of VeltaNoLayoutBlock)
            Dim Panel As VeltaNoLayoutBlock = MakePanel(Fixture, Parts)
            ' A part's layout (its parent the component, located in the panel) finds no part outside that location.
            Assert.Empty(Parts(0).EvaluateQuery("GETEXTERNALELEMENTS", Nothing, VeltaNoQueryResult.GetBlankQueryResult).ResultList)
            ' An empty panel can't be sized on its content: a message, the size stays.
            Dim EmptySize As Integer() = {Panel.Width, Panel.Height}
            Fixture.ClosedWindows.Clear()
            VeltaNoTestSession.RunRibbonFunction(Editor, "SetLayoutDimension")
            Assert.Equal({"VeltaNoMessageBox: VeltaNo Electrical"}, Fixture.ClosedWindows)
            Assert.Equal(EmptySize, {Panel.Width, Panel.Height})
            ' Both parts picked among the elements to lay out, each placed by a click.
            PickInNextExplorer(Fixture, Parts(0), Parts(1))
            VeltaNoTestSession.RunRibbonFunction(Editor, "LayoutElement")
            Dim Display = Fixture.Display()
            Dim Clicks As Point() = {New Point(200, 150), New Point(400, 300)}
            For Each Pixel As Point In Clicks
                VeltaNoTestSession.Click(Display, Pixel)
            Next
            Dim Instances As List(Of VeltaNoLayoutInstance) = Panel.ChildrenLayoutInstances.List.Cast(Of VeltaNoLayoutInstance).ToList
            Assert.Equal(Parts, Instances.Select(Function(Instance) Instance.InstanceOf).OrderBy(Function(Part) Parts.IndexOf(Part)))
            For Each Instance As VeltaNoLayoutInstance In Instances
                Assert.Same(Instance, Instance.InstanceOf.LayoutInstance)
                ' Placed where clicked (to the grid snap).
                Dim Shown As Point = PixelOf(Display, Instance.StoredPosition)
                Assert.True(Clicks.Any(Function(Pixel) Math.Abs(Pixel.X - Shown.X) <= 3 AndAlso Math.Abs(Pixel.Y - Shown.Y) <= 3), Shown.ToString)
            Next
            ' Laid out parts are no longer offered.
            Assert.Equal(0, Panel.ParentLocation.ElementsToLayout(Panel).Count)
            ' With nothing selected (as a Ctrl-drag copy whose count is cancelled leaves it), the
            ' whole ribbon is built: the panel's dimension tools too, and no part's link item.
            Editor.SelectedVeltaNoUIItems.Clear()
            Editor.SetRibbon()
            Assert.NotNull(Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ShowDimensions"))
            Assert.Null(Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("LinkWith"))
            ' With the project's revision closed, no location nor terminal strip can be made: none is returned.
            Dim Project As VeltaNoWorkObject = Panel.ParentLocation.RootWorkObject
            Dim Revision As VeltaNoRevision = Project.ChildConfigurationTools.CurrentRevision
            Revision.Class("Approved by", True).SetValue(Revision, "J. Smith", True, False)
            Revision.Class("Description", True).SetValue(Revision, "First issue", True, False)
            Revision.Status = VeltaNoRevision.RevisionStatus.Closed
            Assert.Null(Project.GetOrCreateLocation("Plant B"))
            Assert.Null(Panel.ParentLocation.GetOrCreateTerminalStrip("X1"))
        End Using
    End Sub

    <Fact>
    Public Sub LaidOutPartsAreSpacedEvenlyPositionedAndSizeThePanel()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Parts As New List(Of VeltaNoLayoutBlock)
            Dim Panel As VeltaNoLayoutBlock = MakePanel(Fixture, Parts)
            PickInNextExplorer(Fixture, Parts(0), Parts(1))
            VeltaNoTestSession.RunRibbonFunction(Editor, "LayoutElement")
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 150))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(400, 300))
            Dim Instances As List(Of VeltaNoLayoutInstance) = Panel.ChildrenLayoutInstances.List.Cast(Of VeltaNoLayoutInstance).OrderBy(Function(Instance) Instance.StoredPosition.X).ToList
            Dim Display = Fixture.Display()
            ' A rubber band over both selects both.
            Drag(Display, New Point(3, 3), New Point(Display.Width - 3, Display.Height - 3))
            Assert.Equal(Instances, Editor.SelectedGraphicaObjects.Select(Function(Item) Item.SourceVeltaNoObject).OrderBy(Function(Instance) Instances.IndexOf(Instance)))
            Editor.SetRibbon()
            Dim Start As Point() = Instances.Select(Function(Instance) Instance.StoredPosition).ToArray
            ' Spaced 5 mm apart, typed in the session's units: the second starts 500 stored units after the first (4000 wide) ends; the first stays.
            Fixture.Answers.Enqueue("5")
            VeltaNoTestSession.RunRibbonFunction(Editor, "SpaceHorzontally")
            Assert.Equal(Start(0), Instances(0).StoredPosition)
            Assert.Equal(New Point(Start(0).X + 4500, Start(1).Y), Instances(1).StoredPosition)
            ' A negative distance is refused with a message; nothing moves.
            Fixture.Answers.Enqueue("-5")
            Fixture.ClosedWindows.Clear()
            VeltaNoTestSession.RunRibbonFunction(Editor, "cstDrawSpaceVertically")
            Assert.Equal(New Point(Start(0).X + 4500, Start(1).Y), Instances(1).StoredPosition)
            Assert.Contains("VeltaNoMessageBox: VeltaNo Electrical", Fixture.ClosedWindows)
            ' The panel takes the size of what is laid out on it.
            VeltaNoTestSession.RunRibbonFunction(Editor, "SetLayoutDimension")
            Assert.Equal({8500, Math.Abs(Start(0).Y - Start(1).Y) + 4000}, {Panel.Width, Panel.Height})
            ' Position: the first part clicked on the display, its position's X typed in the explorer.
            VeltaNoTestSession.Click(Display, New Point(3, 3))
            VeltaNoTestSession.Click(Display, PixelOf(Display, Instances(0).StoredPosition + New Size(2000, 2000)))
            Editor.SetRibbon()
            Fixture.DialogHandler = Function(Dialog)
                                        Dim Explorer As GalveLix.VeltaNoExplorerForm = TryCast(Dialog, GalveLix.VeltaNoExplorerForm)
                                        If Explorer Is Nothing Then Return False
                                        Dim Row As GalveLix.VeltaNoGridRow = VeltaNoTestSession.FindRow(Explorer.MainView.TreeView.RootRow, Instances(0).Position)
                                        If Row Is Nothing Then Return False
                                        Fixture.DialogHandler = Nothing
                                        Row.FieldsExpanded = True
                                        Row.GetCellFromValueHolderName("X").ShowTextValueEditor()
                                        Explorer.MainView.TreeView.TextValueEditor.TextBox.Text = "2000"
                                        Explorer.MainView.TreeView.TextValueEditor.Hide()
                                        Explorer.Close()
                                        Return True
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "SpecifyPosition")
            Assert.Equal(New Point(2000, Start(0).Y), Instances(0).StoredPosition)
            ' Both dragged with the mouse over the first: the second moves into it, the first can't
            ' (it would be inside itself); both stay selected.
            Editor.SelectedVeltaNoUIItems.Clear()
            Dim Target As New GalveLix.VeltaNoGraphicalEditorItem(Instances(0), Display, Instances(0).GetNaturalGraphicalContext())
            For Each Item In {Target, New GalveLix.VeltaNoGraphicalEditorItem(Instances(1), Display, Instances(1).GetNaturalGraphicalContext())}
                Editor.AddToSelectedItems(Item, True, True)
            Next
            Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            Display.GetType.GetProperty("MouseOverItem", Flags).SetValue(Display, Target)
            Display.GetType.GetMethod("UpdateLayoutInstancesParentBeforeMove", Flags).Invoke(Display, Nothing)
            Assert.Equal({Panel, Parts(0)}, Editor.SelectedGraphicaObjects.Select(Function(Item) Item.SourceVeltaNoObject.Parent))
        End Using
    End Sub

    <Fact>
    Public Sub RailAndWireDuctAreDrawnFromTheCatalogueIntoThePanel()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Panel As VeltaNoLayoutBlock = MakePanel(Fixture, New List(Of VeltaNoLayoutBlock))
            Dim Display = Fixture.Display()
            ' The catalogue explorer cancelled: the click places nothing.
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddRail")
            VeltaNoTestSession.Click(Display, New Point(100, 100))
            Assert.Equal(0, Panel.ChildrenLayoutInstances.Count)
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddRail")
            ' Each picked in its catalogue, then drawn by two clicks from left to right.
            For Each Part As String() In {New String() {"AddRail", "Rail 35 mm"}, New String() {"AddWireDuct", "Wire duct 60 mm"}}
                Fixture.ExplorerAnswers.Enqueue(Part(1))
                VeltaNoTestSession.RunRibbonFunction(Editor, Part(0))
                Dim Y As Integer = 100 + Panel.ChildrenLayoutInstances.Count * 100
                VeltaNoTestSession.Click(Display, New Point(100, Y))
                VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 500, Y, 0))
                VeltaNoTestSession.Click(Display, New Point(500, Y))
            Next
            Dim Length As Integer = Display.RootGraphicalEditorItem.GetScaledMousePosition(New Point(500, 100)).X - Display.RootGraphicalEditorItem.GetScaledMousePosition(New Point(100, 100)).X
            Dim Location As VeltaNoLocation = Panel.ParentLocation
            Dim Rail As VeltaNoRail = Location.ChildrenWorkObjects.List.OfType(Of VeltaNoRail).Single
            Dim Duct As VeltaNoWireDuct = Location.ChildrenWorkObjects.List.OfType(Of VeltaNoWireDuct).Single
            ' Each stretched to the length drawn, its layout (35 mm, 60 mm high) laid out on the panel.
            Assert.Equal({Length, Length}, {Rail.Length, Duct.Length})
            For Each Drawn As Object() In {New Object() {Rail, 3500}, New Object() {Duct, 6000}}
                Dim Instance As VeltaNoLayoutInstance = CType(CType(Drawn(0), VeltaNoWorkObject).ChildrenLayouts.List(0), VeltaNoLayoutBlock).LayoutInstance
                Assert.IsType(Of VeltaNoStretchableLayoutInstance)(Instance)
                Assert.Contains(Instance, Panel.ChildrenLayoutInstances.List.Cast(Of VeltaNoLayoutInstance))
                Assert.Equal(New Size(Length, CInt(Drawn(1))), Instance.DisplayedArea.Size)
            Next
            ' Left-justified from the ribbon of the rail (clicked on the panel), then undone: the rail is
            ' no longer justified, and the same item justifies it again.
            VeltaNoTestSession.RunRibbonFunction(Editor, "SelectionMode")
            VeltaNoTestSession.Click(Display, New Point(300, 100))
            Editor.SetRibbon()
            VeltaNoTestSession.RunRibbonFunction(Editor, "SetRailJustifyLeft")
            Assert.Equal(VeltaNoRail.RailJustifications.Left, Rail.Justification)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Undo")
            Assert.Equal(VeltaNoRail.RailJustifications.None, Rail.Justification)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SetRailJustifyLeft")
            Assert.Equal(VeltaNoRail.RailJustifications.Left, Rail.Justification)
        End Using
    End Sub

End Class
