Imports ElviNo

''' <summary>
''' The work that needs symbols on sheets: commons and PLC schematics generated from a
''' module block (with the Standard Environment's channel symbols and default wire), and the
''' terminal strip of terminal symbols wired on a sheet (bridged, sorted, resolved, laid out), run
''' from the editor behind the licence check as a user runs them.
''' </summary>
Public Class PlcAndTerminalStripJobsTests

    Private Shared Sub Run(Fixture As VeltaNoTestSession, FunctionCall As String)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, FunctionCall)
    End Sub

    ''' <summary>
    ''' A PLC with a DI module holding the channels the ribbon items add (in the module's view), and
    ''' the module's graphical block generated from it (one block per module) in a library folder.
    ''' </summary>
    Private Shared Function ModuleBlock(Fixture As VeltaNoTestSession, Project As VeltaNoWorkObject, ParamArray Channels As String()) As VeltaNoGraphicalPLCModule
        Return Assert.Single(ModuleBlocks(Fixture, Project, "OneBlockPictureBox", "DI base", Channels).OfType(Of VeltaNoGraphicalPLCModule))
    End Function

    ''' <summary>
    ''' The same PLC and DI module, and the graphical blocks generated from the library's module
    ''' block into a new library folder: as many per module as the selector's picture picked, named
    ''' after the name the user types.
    ''' </summary>
    Friend Shared Function ModuleBlocks(Fixture As VeltaNoTestSession, Project As VeltaNoWorkObject, Picture As String, BlockName As String, ParamArray Channels As String()) As List(Of VeltaNoWorkBlock)
        Fixture.SelectInTree(Project)
        Run(Fixture, "CreateSubItem|PLC")
        Run(Fixture, "ExecuteQuery|All PLCs")
        Dim Plc As VeltaNoPLC = Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLC))
        Fixture.SelectInTree(Plc)
        Run(Fixture, "AddDIModule")
        Dim InputModule As VeltaNoPLCModule = Plc.ChildrenModules.List(0)
        Fixture.SelectInTree(InputModule)
        Run(Fixture, "OpenView")
        For Each Channel As String In Channels
            Run(Fixture, Channel)
        Next
        ' The library's block for PLC modules, drawn by the user: a frame.
        Dim Library As VeltaNoLibrary = Fixture.Editor.MainEditorContainer.LibraryEditor.CurrentLibrary
        Dim Base As New VeltaNoGraphicalPLCModule(Library.GetOrCreateSpecificLibraryClass(Fixture.Session.Environment(True).GetClassByName("PLC Module")), Nothing, Nothing, "Graphical PLC Module")
        Dim Frame As New VeltaNoRectangleObject(Base, New Point(0, 0), New Point(2000, 4000))
        Fixture.Answers.Enqueue("PLC module")
        Base.Save(True, False, False)
        Dim Target As New VeltaNoLibraryFolder(Library, "PLC blocks")
        Fixture.Answers.Enqueue(BlockName)
        Fixture.DialogHandler = Function(Window As Form)
                                    If TypeOf Window Is GalveLix.VeltaNoPLCBlocksPerModuleSelector Then
                                        VeltaNoTestSession.Raise(Window.Controls.Find(Picture, True).Single, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                        Window.Controls.Find("OKButton", True).OfType(Of Button).Single.PerformClick()
                                        Return True
                                    End If
                                    If TypeOf Window Is GalveLix.VeltaNoLibrarySelector Then
                                        For Each Folder As VeltaNoLibraryFolder In Library.AllLibraryFolders.List
                                            Folder.Expanded = Folder Is Target
                                        Next
                                        VeltaNoTestSession.RunRibbonFunction(Window, "ValidateSelection")
                                        Return True
                                    End If
                                    Return False
                                End Function
        Fixture.Editor.MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.Selected = True
        Run(Fixture, "CreatePLCModuleGraphicalBlock")
        Fixture.DialogHandler = Nothing
        Return Target.ChildrenGraphicalObjects.List.OfType(Of VeltaNoWorkBlock).ToList()
    End Function

    ''' <summary>A rubber band drawn on the display from one corner to the other.</summary>
    Private Shared Sub RubberBand(Fixture As VeltaNoTestSession, First As Point, Last As Point)
        Dim Display As GalveLix.VeltaNoGraphicalDisplay = Fixture.Display()
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, First.X, First.Y, 0))
        VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, First.X, First.Y, 0))
        Display.Capture = True
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, (First.X + Last.X) \ 2, (First.Y + Last.Y) \ 2, 0))
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, Last.X, Last.Y, 0))
        Display.Capture = False
        VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Last.X, Last.Y, 0))
        Application.DoEvents()
        Fixture.Editor.SetRibbon()
    End Sub

    Private Shared Function Wires(Sheet As VeltaNoSheet) As List(Of VeltaNoConnection)
        Return Sheet.Children.List.OfType(Of VeltaNoConnection).ToList()
    End Function

    <Fact>
    Public Sub CommonsOfAModuleBlockPlacedOnASheetGetTheirRungs()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Block As VeltaNoGraphicalPLCModule = ModuleBlock(Fixture, Project, "AddDIChannel", "AddFeedCommon", "AddDIChannel", "AddReturnCommon")
            Assert.Equal(4, Block.ChildrenWorkBlocks.List.OfType(Of VeltaNoGraphicalIO).Count)

            ' The block, placed on a sheet from the library and selected there.
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            Fixture.PickThumbnail(Block)
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 200))
            Dim Placed As VeltaNoGraphicalPLCModule = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoGraphicalPLCModule))
            Assert.Empty(Wires(Sheet))
            Fixture.Display().RootGraphicalEditorItem.Selected = True
            RubberBand(Fixture, New Point(2, 2), New Point(Fixture.Display().Width - 2, Fixture.Display().Height - 2))
            Run(Fixture, "AutoInsertCommons")
            ' One rung for each common, none for the input channels.
            Assert.Equal(2, Wires(Sheet).Count)
        End Using
    End Sub

    <Fact>
    Public Sub PlcSchematicsAreGeneratedOneSheetPerPendingIO()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Block As VeltaNoGraphicalPLCModule = ModuleBlock(Fixture, Project, "AddDIChannel", "AddDIChannel")
            Dim Plc As VeltaNoPLC = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLC).Single
            ' The motor the I/Os drive, in the library.
            Dim Motor As New VeltaNoRectangleObject(Block.Parent, New Point(0, 0), New Point(1000, 1000))
            Motor.CatalogueIDProperty.SetValue(Motor, "Motor", True)

            ' The I/O list: two inputs of that module block (by catalogue ID), driving the motor.
            Dim Workbook As String = Path.Combine(Fixture.Folder, "IO list.xlsx")
            Using Book As New ClosedXML.Excel.XLWorkbook()
                Dim Sheet As ClosedXML.Excel.IXLWorksheet = Book.Worksheets.Add("IO list")
                Dim Cells As String(,) = {{"I/O Type", "Description", "Module block", "Connected To"},
                                          {"Digital Input", "Pump running", Block.CatalogueIDProperty.GetValue(Block, True), "Motor"},
                                          {"Digital Input", "Tank full", Block.CatalogueIDProperty.GetValue(Block, True), "Motor"}}
                For Row As Integer = 0 To Cells.GetUpperBound(0)
                    For Column As Integer = 0 To Cells.GetUpperBound(1)
                        Sheet.Cell(Row + 1, Column + 1).Value = Cells(Row, Column)
                    Next
                Next
                Book.SaveAs(Workbook)
            End Using
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(Workbook)
            Run(Fixture, "ImportIOList")
            Dim Pending As VeltaNoObject() = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLCIO).ToArray()
            Assert.Equal(2, Pending.Length)

            Fixture.SelectInTree(Project)
            Run(Fixture, "ExecuteQuery|UnassignedIOs")
            ' Without a default sheet size for the project: a message, nothing generated.
            Fixture.SelectRows(Fixture.Editor.MainEditorContainer.MainView, Pending)
            Dim Closed As Integer = Fixture.ClosedWindows.Count
            Run(Fixture, "GeneratePLCSchematics")
            Assert.Contains(Fixture.ClosedWindows.Skip(Closed), Function(Window) Window.StartsWith("VeltaNoMessageBox"))
            Assert.Empty(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet))

            ' The default sheet size picked in the project's properties, then generated again.
            Project.Class.PropertyDefinition("Default sheet size").SetValue(Project, Fixture.Session.Environment(True).GetClassByName("A4").HierarchicalPathByString, True)
            Fixture.SelectRows(Fixture.Editor.MainEditorContainer.MainView, Pending)
            Run(Fixture, "GeneratePLCSchematics")
            ' A sheet of that size for each I/O, holding a copy of the module block that represents a new
            ' DI module of the PLC (its channel symbols, its channels).
            Dim Sheets As List(Of VeltaNoSheet) = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).ToList()
            Assert.Equal({"A4", "A4"}, Sheets.Select(Function(Sheet) Sheet.Class.Name))
            Dim Copies As List(Of VeltaNoGraphicalPLCModule) = Sheets.Select(Function(Sheet) Sheet.Children.List.OfType(Of VeltaNoGraphicalPLCModule).Single).ToList()
            Assert.All(Copies, Sub(Copy) Assert.Same(Plc, Copy.RepresentedPLCModule.ParentPLC))
            Assert.Equal(3, Plc.ChildrenModules.Count)
            ' Each I/O went to a channel of its module (leaving the list), whose rung is drawn to the motor.
            Assert.Empty(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLCIO))
            Assert.Equal({"Pump running", "Tank full"}, Copies.Select(Function(Copy) Copy.RepresentedPLCModule.ChildrenIOs.List.Cast(Of VeltaNoPLCIO).Single(Function(Channel) Channel.Tag(True) <> "").Tag(True)))
            Assert.All(Sheets, Sub(Sheet) Assert.Single(Sheet.Children.List.OfType(Of VeltaNoConnection)))
            Assert.All(Sheets, Sub(Sheet) Assert.Single(Sheet.Children.List.OfType(Of VeltaNoRectangleObject)))
        End Using
    End Sub

    ''' <summary>
    ''' A project with a location, and on its sheet three terminal symbols drawn by the user (a
    ''' "Junction" group of two points, representing terminal junctions) above one another and two
    ''' motors on the right, placed from the library (the strip is made for the first terminal).
    ''' Wires: first terminal to the upper motor, third to the lower one, and the second terminal
    ''' to the first one when asked; the nets are built by renumbering. The strip opens in its view.
    ''' </summary>
    Private Shared Function WiredStrip(Fixture As VeltaNoTestSession, JoinSecondToFirst As Boolean, ByRef Sheet As VeltaNoSheet) As VeltaNoTerminalStrip
        Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
        Fixture.SelectInTree(Project)
        Run(Fixture, "CreateSubItem|Location")
        Dim Environment As VeltaNoEnvironment = Fixture.Session.Environment(True)
        Dim LibraryEditor As GalveLix.VeltaNoLibraryEditor = Fixture.Editor.MainEditorContainer.LibraryEditor
        Dim Folder As New VeltaNoLibraryFolder(LibraryEditor.CurrentLibrary, "Terminals")
        Dim Symbol As New VeltaNoGraphicalTerminalJunction(Folder, Nothing, Nothing)
        Dim Frame As New VeltaNoRectangleObject(Symbol, New Point(-300, -300), New Point(600, 600))
        Symbol.WorkObjectClass = Environment.GetClassByName("Terminal junction")
        Dim Group As New VeltaNoConnectionPointGroup(Symbol, "Junction")
        Group.FlowThrough = True
        For Each X As Integer In {-2 * Environment.GridStep, 2 * Environment.GridStep}
            Dim Point As New VeltaNoConnectionPoint(Symbol, X, 0)
            Point.LinkWith(Group, "GroupedIn")
        Next
        Dim MotorAndWire As VeltaNoGraphicalObject() = Fixture.LibrarySymbols()
        Dim Motor As VeltaNoGraphicalObject = MotorAndWire(0)
        Dim Wire As VeltaNoGraphicalObject = MotorAndWire(1)
        Folder.Expanded = True
        LibraryEditor.SetThumbnailViewer(Nothing)
        Application.DoEvents()

        Sheet = Fixture.CreateSheet(Project)
        Dim Display As GalveLix.VeltaNoGraphicalDisplay = Fixture.Display()
        Run(Fixture, "EnableExtensionAxisSnap")
        Run(Fixture, "SnapOrUnsnapToGrid")
        For Each Place As Point In {New Point(150, 150), New Point(150, 250), New Point(150, 350), New Point(350, 350), New Point(350, 150)}
            Fixture.PickThumbnail(If(Place.X = 150, CType(Symbol, VeltaNoGraphicalObject), Motor))
            VeltaNoTestSession.Click(Display, Place)
        Next
        ' The right point of each terminal, the left point of each motor.
        Dim Target As VeltaNoSheet = Sheet
        Dim Points As List(Of Point) = Sheet.Children.List.OfType(Of VeltaNoWorkBlock).Select(Function(Block) Display.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(CType(Block.ConnectionPoints.List(If(TypeOf Block Is VeltaNoGraphicalTerminalJunction, 1, 0)), VeltaNoConstructionPoint).DisplayedPosition(Target), True)).ToList()
        For Each Ends As Integer() In If(JoinSecondToFirst, {({0, 4}), ({2, 3}), ({1, 0})}, {({0, 4}), ({2, 3})})
            Fixture.PickThumbnail(Wire)
            VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 2, 2, 0))
            VeltaNoTestSession.Click(Display, Points(Ends(0)))
            VeltaNoTestSession.Click(Display, Points(Ends(1)))
        Next
        Fixture.SelectInTree(Project)
        Run(Fixture, "Renumber")

        Dim Strip As VeltaNoTerminalStrip = Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoLocation).Single.ChildrenWorkObjects.List.OfType(Of VeltaNoTerminalStrip))
        Run(Fixture, "ExecuteQuery|Terminal Strips")
        Fixture.SelectInTree(Strip)
        Run(Fixture, "OpenView")
        Run(Fixture, "ExecuteQuery|Single level view")
        Return Strip
    End Function

    Private Shared Function Junction(Terminal As VeltaNoTerminal) As VeltaNoTerminalJunction
        Return CType(Terminal.Junctions.List(0), VeltaNoTerminalJunction)
    End Function

    '''<summary>The port of the work object a placed motor symbol represents, at its left point.</summary>
    Private Shared Function MotorPort(Sheet As VeltaNoSheet, Index As Integer) As VeltaNoConnectionPort
        Dim Motor As VeltaNoWorkBlock = Sheet.Children.List.OfType(Of VeltaNoWorkBlock).Where(Function(Block) TypeOf Block IsNot VeltaNoGraphicalTerminalJunction).ElementAt(Index)
        Return CType(Motor.ConnectionPoints.List(0), VeltaNoConnectionPoint).RepresentedConnectionPort
    End Function

    <Fact>
    Public Sub TerminalsOfOneNetAreBridged()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Nothing
            Dim Strip As VeltaNoTerminalStrip = WiredStrip(Fixture, True, Sheet)
            Dim Terminals As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            Assert.Equal(3, Terminals.Count)
            Assert.All(Sheet.Children.List.OfType(Of VeltaNoGraphicalTerminalJunction), Sub(Symbol) Assert.NotNull(Symbol.RepresentedJunction))
            Fixture.SelectRows(Nothing, Terminals.ToArray())
            Run(Fixture, "BridgeJunctionsWithSameNet")
            Assert.Equal({True, True, False}, Terminals.Select(Function(Terminal) Junction(Terminal).IsBridged))
        End Using
    End Sub

    <Fact>
    Public Sub TerminalsAreSortedByTheNumbersOfTheirNets()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Nothing
            Dim Strip As VeltaNoTerminalStrip = WiredStrip(Fixture, True, Sheet)
            Dim Terminals As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            ' The user numbers the nets: W2 for the first two terminals, W1 for the third.
            For Each Terminal As VeltaNoTerminal In Terminals
                Dim Net As VeltaNoEquipotential = Junction(Terminal).GetEquipotential()
                Net.Class.PropertyDefinition("Number").SetValue(Net, If(Terminal Is Terminals(2), "W1", "W2"), True)
            Next
            Fixture.SelectRows(Nothing, Terminals.ToArray())
            Run(Fixture, "cstSortTerminalsByWireNumber")
            Assert.Equal({Terminals(2), Terminals(0), Terminals(1)}, Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal))
        End Using
    End Sub

    <Fact>
    Public Sub TerminalsAreResolvedToTheComponentsWiredToThemAndSortedByThem()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Nothing
            Dim Strip As VeltaNoTerminalStrip = WiredStrip(Fixture, False, Sheet)
            Dim Terminals As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            Fixture.SelectRows(Nothing, Terminals.ToArray())
            Run(Fixture, "ResolveConnectedToOnTerminals")
            ' Side A: the motor's port wired to each terminal (stored), not connected for the second.
            Assert.Same(MotorPort(Sheet, 1), Assert.Single(Junction(Terminals(0)).GetConnectedTo(VeltaNoTerminalStrip.Sides.SideA)))
            Assert.Same(MotorPort(Sheet, 0), Assert.Single(Junction(Terminals(2)).GetConnectedTo(VeltaNoTerminalStrip.Sides.SideA)))
            Assert.Equal(VeltaNoTerminalJunction.cstNotConnectedFlag, Junction(Terminals(1)).ConnectedSideA)
            Dim Labels As List(Of String) = Terminals.Select(Function(Terminal)
                                                                 Dim Label As String = ""
                                                                 Junction(Terminal).GetConnectedTo(VeltaNoTerminalStrip.Sides.SideA, Label, "/")
                                                                 Return Label
                                                             End Function).ToList()
            Assert.Equal({"-K1", "", "-K2"}, Labels.Select(Function(Label) Label.Split(" "c)(0)))
            ' Side B holds nothing: the order stays.
            Fixture.SelectRows(Nothing, Terminals.ToArray())
            Run(Fixture, "SortAccordingToSideBItems")
            Assert.Equal(Terminals, Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal))
            ' Side A: the unconnected terminal, then the one of -K1, then the one of -K2.
            Fixture.SelectRows(Nothing, Terminals.ToArray())
            Run(Fixture, "SortAccordingToSideAItems")
            Assert.Equal({Terminals(1), Terminals(0), Terminals(2)}, Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal))
        End Using
    End Sub

    <Fact>
    Public Sub TerminalStripIsLaidOutOnASheetWithTheDefaultHeader()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Nothing
            Dim Strip As VeltaNoTerminalStrip = WiredStrip(Fixture, False, Sheet)
            ' The library's default terminal strip header, drawn by the user: a frame listing the
            ' strip's terminals downwards, one single level item (a frame) each.
            Dim Library As VeltaNoLibrary = Fixture.Editor.MainEditorContainer.LibraryEditor.CurrentLibrary
            Dim Header As New VeltaNoTerminalStripListHeader(Library.GetOrCreateSpecificLibraryClass(Fixture.Session.Environment(True).GetClassByName("TS Header")), Nothing, Nothing, "TS Header")
            Dim Frame As New VeltaNoRectangleObject(Header, New Point(0, 0), New Point(3000, 600))
            Header.Query = "GetWorkObjects(Class:""Terminal"")"
            Dim Item As New VeltaNoTerminalListItem(Header, Nothing, Nothing, "Terminal list item")
            Dim ItemFrame As New VeltaNoRectangleObject(Item, New Point(0, -600), New Point(3000, 600))
            Assert.Same(Header, Library.DefaultTerminalStripHeader)

            ' From the strip's view: the sheet picked in the explorer, then the header placed on it.
            Fixture.ExplorerAnswers.Enqueue(Sheet.DisplayedLabel(False))
            Run(Fixture, "LayoutTerminalStrip")
            VeltaNoTestSession.Click(Fixture.Display(), New Point(300, 250))
            Dim Placed As VeltaNoTerminalStripListHeader = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoTerminalStripListHeader))
            Assert.Same(Strip, Placed.RepresentedTerminalStrip)
            ' Drawn, it lists the three terminals under the header.
            Fixture.Display().Refresh()
            Application.DoEvents()
            Assert.Equal(Frame.DisplayedArea.Height + 3 * Item.DisplayedArea.Height, Placed.DisplayedArea.Height)
        End Using
    End Sub

End Class
