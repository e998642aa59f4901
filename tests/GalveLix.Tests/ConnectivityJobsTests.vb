' Drives the GalveLix editor through VeltaNoTestSession as a user would: ribbon function calls run
' against the current selection, and queued answers (Answers, FileAnswers, ExplorerAnswers) or a
' DialogHandler stand in for the prompts, file dialogs, explorers and forms those calls open. Each
' test starts a session, opens the editor and creates a project, then builds and checks terminal
' strips, cables and wires, connectors and pins, components, PLC modules and I/Os, cross
' references and off-page references. Helpers such as Levels, Labels, WiresOf, Tags and IOList
' flatten the model into comma-joined strings, so that one assertion checks order and content
' together. Selection comes before each Run, because what the ribbon offers depends on what is
' selected.
Imports ElviNo

''' <summary>
''' Terminal strips, cables and harnesses, PLC and I/O, cross-references, renumbering,
''' run from the editor behind the licence check as a user runs them (ribbon items, dialogs
''' answered).
''' </summary>
Public Class ConnectivityJobsTests

    ''' <summary>Runs a ribbon item that the selection offers, failing when it is not offered.</summary>
    Private Shared Sub Run(Fixture As VeltaNoTestSession, FunctionCall As String)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, FunctionCall)
    End Sub

    Private Shared Function Levels(Strip As VeltaNoTerminalStrip) As String
        ' One entry per terminal, its junction count, that is its number of stacked levels:
        ' "2,1,1,1" reads as one two-level terminal followed by three single-level ones.
        Return String.Join(",", Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).Select(Function(Terminal) Terminal.Junctions.Count))
    End Function

    ''' <summary>
    ''' A project with the locations Cabinet and Field (created from the ribbon, named in the
    ''' grid) and a terminal strip in Cabinet holding three terminals, shown in its own view.
    ''' </summary>
    Private Shared Function StripWithTerminals(Fixture As VeltaNoTestSession) As VeltaNoTerminalStrip
        Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
        Fixture.SelectInTree(Project)
        ' Each call adds one Location under the selected project; the two are then found by type
        ' in child order and renamed, so which one becomes "Cabinet" depends on that order.
        Run(Fixture, "CreateSubItem|Location")
        Run(Fixture, "CreateSubItem|Location")
        Dim Locations As List(Of VeltaNoLocation) = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoLocation).ToList()
        Locations(0).Name = "Cabinet"
        Locations(1).Name = "Field"
        Fixture.SelectInTree(Project)
        ' Queued before the call because CreateTerminalStrip asks in an explorer where the strip
        ' goes; the answer only matches after the rename above.
        Fixture.ExplorerAnswers.Enqueue("Location (Cabinet)")
        Run(Fixture, "CreateTerminalStrip")
        Dim Strip As VeltaNoTerminalStrip = Assert.Single(Locations(0).ChildrenWorkObjects.List.OfType(Of VeltaNoTerminalStrip))
        ' Shows the terminal strips in the tree, where the new strip is then selected as the
        ' parent of the terminals.
        Run(Fixture, "ExecuteQuery|Terminal Strips")
        Fixture.SelectInTree(Strip)
        ' The strip is selected again before each terminal, so all three go under it and the strip
        ' starts at "1,1,1".
        For Count As Integer = 1 To 3
            Run(Fixture, "CreateSubItem|Terminal")
        Next
        ' The strip opened in its own view with the single-level query: the rows that
        ' SelectRows(Nothing, ...) picks from in the tests.
        Run(Fixture, "OpenView")
        Run(Fixture, "ExecuteQuery|Single level view")
        Return Strip
    End Function

    <Fact>
    Public Sub TerminalStripIsFilledStackedUnstackedAndGroupStacked()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Strip As VeltaNoTerminalStrip = StripWithTerminals(Fixture)
            Assert.Equal("1,1,1", Levels(Strip))

            ' Each insertion goes in front of the selected terminal row.
            Dim First As VeltaNoTerminal = Strip.ChildrenTerminals.List(0)
            ' Trace from T1,T2,T3 with First = T1 selected each time: a terminal goes before T1,
            ' then an end stop, a separator, a ground terminal and a group marker, each between
            ' the previous insertion and T1.
            For Each Insertion As String In {"InsertTerminal", "InsertEndStop", "InsertSeparator", "InsertGroudTerminal", "InsertGroupMarker"}
                Fixture.SelectRows(Nothing, First)
                Run(Fixture, Insertion)
            Next
            ' Only children whose class derives from "Terminal strip element" are listed, in child
            ' order; the ground terminal's class is "Terminal", hence five "Terminal" entries.
            Dim Elements As List(Of String) = Strip.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Where(Function(Element) Element.Class.IsSubClassOf("Terminal strip element")).Select(Function(Element) Element.Class.Name).ToList()
            Assert.Equal({"Terminal", "End stop", "Separator", "Terminal", "Group marker", "Terminal", "Terminal", "Terminal"}, Elements)
            ' Exactly one terminal has a ground junction first: the one InsertGroudTerminal made.
            Assert.Equal(1, Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).Count(Function(Terminal) TypeOf Terminal.Junctions.List(0) Is VeltaNoGroundTerminalJunction))

            Dim Terminals As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            Fixture.SelectRows(Nothing, Terminals(0), Terminals(1))
            ' Merging the first two of the five terminals stacks them as one terminal of two
            ' levels, so four terminals remain.
            Run(Fixture, "MergeTerminals")
            Assert.Equal("2,1,1,1", Levels(Strip))

            Fixture.SelectRows(Nothing, Strip.ChildrenTerminals.List(0))
            ' Unstacking the two-level terminal splits it back into two single-level terminals,
            ' five in all.
            Run(Fixture, "UnstackTerminals")
            Assert.Equal("1,1,1,1,1", Levels(Strip))

            ' The stack form: three levels, split order (the user clicks both pictures, then Enter).
            Fixture.DialogHandler = Function(Window As Form)
                                        If TypeOf Window IsNot GalveLix.VeltaNoTerminalStripStackForm Then Return False
                                        For Each Picture As PictureBox In Window.Controls.OfType(Of PictureBox)
                                            ' The two pictures are told apart only by their
                                            ' Location on the form; moving them on the form makes
                                            ' this handler click nothing.
                                            If Picture.Location = New Point(325, 150) OrElse Picture.Location = New Point(400, 265) Then VeltaNoTestSession.Raise(Picture, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                        Next
                                        VeltaNoTestSession.Raise(Window, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                        Return True
                                    End Function
            ' All five single-level terminals are selected before the group stack; the result is
            ' two terminals of three levels each.
            Fixture.SelectRows(Nothing, Strip.ChildrenTerminals.List.Cast(Of VeltaNoObject).ToArray())
            Run(Fixture, "GroupStackTerminals")
            Assert.Equal("3,3", Levels(Strip))
        End Using
    End Sub

    <Fact>
    Public Sub TerminalMovedToPositionZeroGoesFirst()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Strip As VeltaNoTerminalStrip = StripWithTerminals(Fixture)
            Dim Terminals As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            ' The last terminal, moved to the position the user types: 0, before the first one.
            Fixture.SelectRows(Nothing, Terminals(2))
            ' The typed position must be queued before Run, since the prompt opens during the
            ' call.
            Fixture.Answers.Enqueue("0")
            Run(Fixture, "MoveToPosition")
            ' Position 0 puts the moved terminal before all others: T3, T1, T2.
            Assert.Equal({Terminals(2), Terminals(0), Terminals(1)}, Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal))
        End Using
    End Sub

    <Fact>
    Public Sub StackedStripIsNotSortedAndAnIOListWithoutDescriptionsIsRefused()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Strip As VeltaNoTerminalStrip = StripWithTerminals(Fixture)
            Dim Terminals As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            Fixture.SelectRows(Nothing, Terminals(0), Terminals(1))
            Run(Fixture, "MergeTerminals")
            ' A strip with a stacked terminal is not sorted by wire number: a message, no move.
            Dim Order As List(Of VeltaNoTerminal) = Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList()
            ' ClosedWindows only grows; counting from this mark checks only the windows this sort
            ' closed.
            Dim Closed As Integer = Fixture.ClosedWindows.Count
            Fixture.SelectRows(Nothing, Strip)
            ' Run with the strip itself selected in its view, not its terminals.
            Run(Fixture, "cstSortTerminalsByWireNumber")
            Assert.Equal(Order, Strip.ChildrenTerminals.List.Cast(Of VeltaNoTerminal).ToList())
            Assert.Contains(Fixture.ClosedWindows.Skip(Closed), Function(Window) Window.StartsWith("VeltaNoMessageBox"))

            ' An I/O list whose descriptions are in a column not named "Description".
            Dim Project As VeltaNoWorkObject = Strip.RootWorkObject
            Dim Workbook As String = Path.Combine(Fixture.Folder, "Comments.xlsx")
            Using Book As New ClosedXML.Excel.XLWorkbook()
                Dim Sheet As ClosedXML.Excel.IXLWorksheet = Book.Worksheets.Add("IO list")
                ' The description column is headed "Comment", not "Description", and the import
                ' refuses the list for it.
                Sheet.Cell(1, 1).Value = "I/O Type" : Sheet.Cell(1, 2).Value = "Comment"
                Sheet.Cell(2, 1).Value = "Digital Input" : Sheet.Cell(2, 2).Value = "Pump running"
                Book.SaveAs(Workbook)
            End Using
            Closed = Fixture.ClosedWindows.Count
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(Workbook)
            Run(Fixture, "ImportIOList")
            ' No I/O is made from the refused list.
            Assert.Empty(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLCIO))
            ' The error, then the end of the import.
            Assert.Equal(2, Fixture.ClosedWindows.Skip(Closed).Count(Function(Window) Window.StartsWith("MessageBoxForm") OrElse Window.StartsWith("VeltaNoMessageBox")))
        End Using
    End Sub

    Private Shared Function Offered(Fixture As VeltaNoTestSession, FunctionCall As String) As Boolean
        ' An item counts as offered when the ribbon template built for the current selection holds
        ' one with that function call.
        Return Fixture.Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(FunctionCall) IsNot Nothing
    End Function

    Private Shared Function Labels(Owner As VeltaNoWorkObject) As String
        ' The DisplayedLabel of each work-object child of the owner, in child order.
        Return String.Join(",", Owner.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Select(Function(Child) Child.DisplayedLabel))
    End Function

    <Fact>
    Public Sub CableWiresAreTwistedAndConnectorPinsAssignedEachSwapFromItsOwnItem()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            ' The explorer answer picks the kind of cable, "Control cable", when
            ' CreateSubItem|Cable asks.
            Fixture.ExplorerAnswers.Enqueue("Control cable")
            Run(Fixture, "CreateSubItem|Cable")
            Dim Cable As VeltaNoCable = Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoCable))
            Run(Fixture, "ExecuteQuery|Cables")
            ' The cable is selected again before each wire, so all four go under it, numbered 1 to
            ' 4.
            For Count As Integer = 1 To 4
                Fixture.SelectInTree(Cable)
                Run(Fixture, "CreateSubItem|Wire")
            Next
            ' The cable's label and its children's labels in one string: cable -W1 holding wires 1
            ' to 4.
            Assert.Equal("-W1:1,2,3,4", Cable.DisplayedLabel & ":" & Labels(Cable))

            Dim Wires As List(Of VeltaNoWire) = Cable.ChildrenWires.List.Cast(Of VeltaNoWire).ToList()
            Fixture.SelectRows(Nothing, Wires(0), Wires(1))
            ' With two wires selected the wire swap is offered and the pin swap is not; the
            ' reverse is checked with two pins below.
            Assert.True(Offered(Fixture, "SwapCableWires"))
            Assert.False(Offered(Fixture, "SwapConnectorPins"))
            ' Moves the two selected wires into a new child cable of class "Twisted group".
            Run(Fixture, "TransferInTwistedGroup")
            Dim Twisted As VeltaNoCable = Assert.Single(Cable.ChildrenWorkObjects.List.OfType(Of VeltaNoCable))
            Assert.Equal("Twisted group", Twisted.Class.Name)
            ' The wires are cut and pasted in the group, their numbers frozen meanwhile.
            Assert.Equal("1,2", String.Join(",", Twisted.ChildrenWires.List.Cast(Of VeltaNoWire).Select(Function(Wire) Wire.Number)))
            ' The wires left in the cable keep 3 and 4; they are not renumbered to close the gap.
            Assert.Equal("3,4", String.Join(",", Cable.ChildrenWires.List.Cast(Of VeltaNoWire).Select(Function(Wire) Wire.Number)))

            Fixture.SelectInTree(Project)
            Run(Fixture, "CreateSubItem|Connector")
            Run(Fixture, "CreateSubItem|Connector")
            Run(Fixture, "ExecuteQuery|All Connectors")
            Dim Connectors As List(Of VeltaNoConnector) = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoConnector).ToList()
            ' The first connector is selected again before each pin, giving it pins 1 to 3.
            For Count As Integer = 1 To 3
                Fixture.SelectInTree(Connectors(0))
                Run(Fixture, "CreateSubItem|Connector pin")
            Next
            Dim Pins As List(Of VeltaNoConnectorPin) = Connectors(0).ChildrenWorkObjects.List.OfType(Of VeltaNoConnectorPin).ToList()
            Assert.Equal("-X1:1,2,3", Connectors(0).DisplayedLabel & ":" & Labels(Connectors(0)))
            Fixture.SelectRows(Nothing, Pins(0), Pins(1))
            Assert.True(Offered(Fixture, "SwapConnectorPins"))
            Assert.False(Offered(Fixture, "SwapCableWires"))

            ' The third pin is given to the other connector, picked in the explorer.
            Fixture.SelectInTree(Pins(2))
            ' "-X2" is the second connector's label, picked in the explorer as the pin's new
            ' owner.
            Fixture.ExplorerAnswers.Enqueue("-X2")
            Run(Fixture, "AssignToConnector")
            ' The moved pin, formerly 3 under -X1, is labelled "1" under -X2.
            Assert.Equal("1", Labels(Connectors(1)))
        End Using
    End Sub

    ''' <summary>Numbers of the cable wires each wire of a sheet runs in, top to bottom.</summary>
    Private Shared Function WiresOf(Connections As List(Of VeltaNoConnection)) As String
        ' Each connection gives the numbers of its associated cable wires joined by "+", and the
        ' connections are joined by ","; a connection in no cable gives an empty entry.
        Return String.Join(",", Connections.Select(Function(Connection) String.Join("+", Connection.AssociatedWires().List.Cast(Of VeltaNoWire).Select(Function(Wire) Wire.Number))))
    End Function

    <Fact>
    Public Sub WiresUnderACableIndicatorAreSwappedAndRenumberedAndThePinsAtTheirEndsSwapped()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            Fixture.ExplorerAnswers.Enqueue("Control cable")
            Run(Fixture, "CreateSubItem|Cable")
            Dim Cable As VeltaNoCable = Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoCable))
            Run(Fixture, "ExecuteQuery|Cables")
            For Count As Integer = 1 To 3
                Fixture.SelectInTree(Cable)
                Run(Fixture, "CreateSubItem|Wire")
            Next
            ' The library's wire, and a cable indicator (a line segment drawn on a draft sheet of the saved project) added to its folder.
            Dim LibraryEditor As GalveLix.VeltaNoLibraryEditor = Fixture.Editor.MainEditorContainer.LibraryEditor
            ' The second library symbol is the wire the user draws with; its folder is also where
            ' the indicator is pasted.
            Dim Wire As VeltaNoGraphicalObject = Fixture.LibrarySymbols()(1)
            Dim Folder As VeltaNoLibraryFolder = CType(Wire.Parent, VeltaNoLibraryFolder)
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.Folder, "Cabling.VeltaNoFile"))
            Run(Fixture, "SaveAs")
            Dim Draft As VeltaNoSheet = Fixture.CreateSheet(Project)
            Dim Stroke As New VeltaNoLineSegmentObject(Draft, New Point(0, 0), New Point(0, 1000))
            ' The single line segment is made into a block of class "Cable indicator"; the test
            ' after this one shows that a block without a line segment fails.
            Dim Block As VeltaNoGraphicalBlock = VeltaNoGraphicalBlock.CreateBlock(Draft, New List(Of VeltaNoGraphicalObject) From {Stroke}, Draft, Fixture.Session.Environment(True).GetClassByName("Cable indicator"))
            ' Saved in the environment (named), then copied to the folder.
            Fixture.Answers.Enqueue("Cable mark")
            Block.Save(True, False, False)
            Block.Copy(True, False)
            ' Paste returns what it pasted; the first item is the indicator's copy in the library
            ' folder, which is the symbol picked for drawing below.
            Dim Indicator As VeltaNoCableIndicator = CType(Folder.Paste()(0), VeltaNoCableIndicator)
            ' The thumbnail viewer is reset and pending window messages are run before
            ' PickThumbnail looks for the new symbol.
            LibraryEditor.SetThumbnailViewer(Nothing)
            Application.DoEvents()

            ' Three horizontal wires on a sheet, then the indicator drawn down across them.
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            ' Each wire is drawn by picking the wire symbol and then clicking its two ends, from X
            ' 100 to X 300 at display Y 200, 260 and 320.
            For Each Y As Integer In {200, 260, 320}
                Fixture.PickThumbnail(Wire)
                VeltaNoTestSession.Click(Fixture.Display(), New Point(100, Y))
                VeltaNoTestSession.Click(Fixture.Display(), New Point(300, Y))
            Next
            ' Sorted by descending sheet Y rather than taken in child order, so the list order
            ' does not depend on the order in which connections were added.
            Dim Connections As List(Of VeltaNoConnection) = Sheet.Children.List.OfType(Of VeltaNoConnection).OrderByDescending(Function(Connection) Connection.DisplayedPosition(Sheet, False, True, 0).Y).ToList()
            Assert.Equal(3, Connections.Count)
            Fixture.DialogHandler = Function(Window As Form)
                                        Dim Explorer As GalveLix.VeltaNoExplorerForm = TryCast(Window, GalveLix.VeltaNoExplorerForm)
                                        ' When the explorer opened to pick the cable has run fewer
                                        ' than two queries, the Cables query is run in it so that
                                        ' "-W1" is there for the queued answer; False leaves the
                                        ' window to that answer.
                                        If Explorer IsNot Nothing AndAlso Explorer.MainView.TreeView.RootRow.ExecutedQueries.Count < 2 Then VeltaNoTestSession.RunRibbonFunction(Explorer, "ExecuteQuery|Cables")
                                        Return False
                                    End Function
            Fixture.ExplorerAnswers.Enqueue("-W1")
            Fixture.PickThumbnail(Indicator)
            ' The indicator is drawn down from display Y 150 to 370 at X 200, the wires'
            ' midpoints, so it crosses all three.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 150))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 370))
            Fixture.DialogHandler = Nothing
            Dim Placed As VeltaNoCableIndicator = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoCableIndicator))
            Assert.Same(Cable, Placed.RepresentedCable)
            ' The crossed wires take the cable's wires in order, 1 to 3 from the top.
            Assert.Equal("1,2,3", WiresOf(Connections))

            ' Wires 1 and 3 swapped from their rows under the cable.
            Dim Wires As List(Of VeltaNoWire) = Cable.ChildrenWires.List.Cast(Of VeltaNoWire).ToList()
            ' The rows are selected in the editor's main view rather than in the default that
            ' Nothing gives.
            Fixture.SelectRows(Fixture.Editor.MainEditorContainer.MainView, Wires(0), Wires(2))
            Run(Fixture, "SwapCableWires")
            ' Swapping wires 1 and 3 swaps the drawn connections they run in: the top now carries
            ' 3 and the bottom 1.
            Assert.Equal("3,2,1", WiresOf(Connections))

            ' Numbers typed by hand, then renumbered by the cable's wire format, in the order the wires are drawn.
            For Each CableWire As VeltaNoWire In Wires
                ' Tags W0, W1, W2 set by hand in cable order, to be overwritten by the renumber.
                CableWire.WorkIDProperty.SetValue(CableWire, "W" & Wires.IndexOf(CableWire), True)
            Next
            Fixture.SelectInTree(Cable)
            Run(Fixture, "RenumberCableWires")
            ' Renumbering follows the drawn order: the top connection carries the old wire 3,
            ' which becomes 1, the middle stays 2 and the bottom becomes 3.
            Assert.Equal("1,2,3", WiresOf(Connections))
            ' Read in the cable's own order (old wires 1, 2, 3), the new numbers are therefore 3,
            ' 2, 1.
            Assert.Equal("3,2,1", String.Join(",", Wires.Select(Function(CableWire) CableWire.Number)))

            ' The connector -X1 with two pins; a pin symbol (its "Pin" group of two points) placed at the two upper wires' left ends takes them in turn.
            Fixture.SelectInTree(Project)
            Run(Fixture, "CreateSubItem|Connector")
            Run(Fixture, "ExecuteQuery|All Connectors")
            Dim Connector As VeltaNoConnector = Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoConnector))
            For Count As Integer = 1 To 2
                Fixture.SelectInTree(Connector)
                Run(Fixture, "CreateSubItem|Connector pin")
            Next
            ' A pin symbol built in code in the library folder: a 500-unit line with two
            ' connection points grouped under "Pin".
            Dim PinSymbol As New VeltaNoGraphicalConnectorPin(Folder, Nothing, Nothing)
            Dim PinLine As New VeltaNoLineSegmentObject(PinSymbol, New Point(0, 0), New Point(500, 0))
            Dim PinGroup As New VeltaNoConnectionPointGroup(PinSymbol, "Pin")
            For Each X As Integer In {0, 500}
                Dim PinPoint As New VeltaNoConnectionPoint(PinSymbol, X, 0)
                ' Each point joins the group through a "GroupedIn" link, which is what makes the
                ' two points one pin.
                PinPoint.LinkWith(PinGroup, "GroupedIn")
            Next
            LibraryEditor.SetThumbnailViewer(Nothing)
            Fixture.ExplorerAnswers.Enqueue("-X1")
            ' Each pin symbol is placed at X 100, the left end of one of the two upper wires; the
            ' symbols take -X1's pins in placement order.
            For Each Y As Integer In {200, 260}
                Fixture.PickThumbnail(PinSymbol)
                VeltaNoTestSession.Click(Fixture.Display(), New Point(100, Y))
            Next
            Dim PinBlocks As List(Of VeltaNoGraphicalConnectorPin) = Sheet.Children.List.OfType(Of VeltaNoGraphicalConnectorPin).ToList()
            Dim Pins As List(Of VeltaNoConnectorPin) = Connector.ChildrenWorkObjects.List.OfType(Of VeltaNoConnectorPin).ToList()
            ' The first block placed represents pin 1 and the second represents pin 2.
            Assert.Equal({Pins(0), Pins(1)}, PinBlocks.Select(Function(PinBlock) PinBlock.RepresentedPin))
            Fixture.SelectRows(Fixture.Editor.MainEditorContainer.MainView, Pins(0), Pins(1))
            Run(Fixture, "SwapConnectorPins")
            ' The swap exchanges which pin each block represents; the blocks themselves stay where
            ' they were placed.
            Assert.Equal({Pins(1), Pins(0)}, PinBlocks.Select(Function(PinBlock) PinBlock.RepresentedPin))
        End Using
    End Sub

    <Fact>
    Public Sub CableIndicatorNeedsALineSegment()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Draft As VeltaNoSheet = Fixture.CreateSheet(Fixture.CreateProject())
            Dim Frame As New VeltaNoRectangleObject(Draft, New Point(0, 0), New Point(1000, 1000))
            Dim Closed As Integer = Fixture.ClosedWindows.Count
            ' A rectangle is the only element: creating a "Cable indicator" from it sets
            ' CreationError and shows a message box.
            Dim Block As VeltaNoGraphicalBlock = VeltaNoGraphicalBlock.CreateBlock(Draft, New List(Of VeltaNoGraphicalObject) From {Frame}, Draft, Fixture.Session.Environment(True).GetClassByName("Cable indicator"))
            Assert.True(Block.CreationError)
            Assert.Contains(Fixture.ClosedWindows.Skip(Closed), Function(Window) Window.StartsWith("VeltaNoMessageBox"))
        End Using
    End Sub

    ''' <summary>The texts a block on a sheet shows, as the sheet exports them (DXF, print).</summary>
    Private Shared Function ShownTexts(Block As VeltaNoGraphicalBlock) As IEnumerable(Of String)
        ' The context is the chain from the block's sheet down to the block, as the sheet passes
        ' it when exporting; only text values are kept.
        Dim Context As New VeltaNoDictionary
        Context.Add(Block.TopLevelParentGraphicalElement)
        Context.Add(Block)
        Return Block.GetExportedObjects(Context).OfType(Of VeltaNoExportedTextObject).Select(Function(Text) Text.Value)
    End Function

    <Fact>
    Public Sub BlocksOfOneComponentOnTwoSheetsAreLinkedCrossReferencedNavigatedAndUnlinked()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            ' The library's component symbols, 30 mm lines: a coil, and a contact whose two connection points make a NO contact.
            Dim LibraryEditor As GalveLix.VeltaNoLibraryEditor = Fixture.Editor.MainEditorContainer.LibraryEditor
            ' A "Relays" folder in the editor's current library; both symbols are work blocks for
            ' the Component class.
            Dim Folder As New VeltaNoLibraryFolder(LibraryEditor.CurrentLibrary, "Relays")
            Dim Symbols As New List(Of VeltaNoWorkBlock)
            For Count As Integer = 1 To 2
                Symbols.Add(New VeltaNoWorkBlock(Folder, Nothing, Nothing, "Work block", WorkFieldClassName:="Component"))
                Dim Line As New VeltaNoLineSegmentObject(Symbols.Last, New Point(0, 0), New Point(3000, 0))
            Next
            ' Only the second symbol gets the "NO" group of two points, which makes it the
            ' contact; the first, with none, is the coil.
            Dim NO As New VeltaNoConnectionPointGroup(Symbols(1), "NO")
            For Each X As Integer In {0, 3000}
                Dim Point As New VeltaNoConnectionPoint(Symbols(1), X, 0)
                Point.LinkWith(NO, "GroupedIn")
            Next
            ' The folder is expanded and the viewer reset so that both symbols can be picked as
            ' thumbnails.
            Folder.Expanded = True
            LibraryEditor.SetThumbnailViewer(Nothing)
            Application.DoEvents()

            ' The sheets' title block (a text drawn on a draft sheet as a block, pasted into the library's sheet folder).
            Dim Draft As VeltaNoSheet = Fixture.CreateSheet(Project)
            Dim Environment As VeltaNoEnvironment = Fixture.Session.Environment(True)
            ' The title block is copied and then pasted into the default library's class for
            ' sheets, before the sheets below are created.
            VeltaNoGraphicalBlock.CreateBlock(Draft, New List(Of VeltaNoGraphicalObject) From {New VeltaNoTextObject(Draft, "Relays", New Point(1000, 1000), 500)}, Draft, Environment.GetClassByName("Title Block")).Copy(True, False)
            Environment.GetDefaultLibrary().GetOrCreateSpecificLibraryClass(Environment.GetClassByName("Sheet")).Paste()

            ' The coil on the first sheet, a contact on the second: each of its own component.
            Dim Sheets As New List(Of VeltaNoSheet)
            Dim Blocks As New List(Of VeltaNoWorkBlock)
            For Count As Integer = 1 To 2
                Sheets.Add(Fixture.CreateSheet(Project))
                Fixture.PickThumbnail(Symbols(Count - 1))
                ' Each symbol is placed at display 150,150 on its own new sheet, and each
                ' placement makes its own component.
                VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 150))
                Blocks.Add(Assert.Single(Sheets.Last.Children.List.OfType(Of VeltaNoWorkBlock)))
            Next
            Dim Coil As VeltaNoWorkObject = Blocks(0).RepresentedWorkObject
            Assert.NotSame(Coil, Blocks(1).RepresentedWorkObject)

            ' "Link with" on the contact (just placed, selected), then a click on the coil on the first sheet's tab.
            Fixture.Editor.SetRibbon()
            Run(Fixture, "LinkWith")
            Fixture.Editor.MainEditorContainer.ViewTray.AddView(CType(Sheets(0), VeltaNoGraphicalElement))
            ' With the first sheet's view shown, the click on the coil picks the component the
            ' contact is linked to.
            PointAndClick(Fixture.Display(), New Point(150, 150))
            Assert.Same(Coil, Blocks(1).RepresentedWorkObject)
            ' The contact's own component is gone: a single Component is left under the project.
            Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Where(Function(Child) Child.Class.Name = "Component"))

            ' A cross reference added to the coil; selected, "Navigate" shows the contact's sheet.
            Fixture.Editor.SetToIdle()
            ' Back to idle, the coil is clicked to select it before AddCrossRef.
            PointAndClick(Fixture.Display(), New Point(150, 150))
            Fixture.Editor.SetRibbon()
            Run(Fixture, "AddCrossRef")
            Dim CrossReference As VeltaNoCrossReference = Assert.Single(Blocks(0).Children.List.OfType(Of VeltaNoCrossReference))
            ' Shown as icons (the default), then as texts: the contact's sheet position, then with its class's prefix.
            Assert.Equal({"3.3"}, ShownTexts(Blocks(0)))
            ' CrossReferenceDisplayMode belongs to the session, so the change affects every cross
            ' reference shown, not only this one.
            Fixture.Session.CrossReferenceDisplayMode = VeltaNoSession.CrossReferenceDisplayModes.Text
            Assert.Equal({"NO  3.3"}, ShownTexts(Blocks(0)))
            ' A click 4 pixels off the block's point selects the cross reference for Navigate.
            PointAndClick(Fixture.Display(), New Point(154, 154))
            Run(Fixture, "Navigate")
            ' Navigate switches the display to the contact's sheet.
            Assert.Same(Sheets(1), Fixture.Display().RootGraphicalEditorItem.SourceVeltaNoGraphicalElement)
            ' Its text made larger (size 120) and drawn: a click near the text's top right corner, seen at zoom 1, finds it.
            Dim Context As New VeltaNoDictionary
            Context.Add(Blocks(0).TopLevelParentGraphicalElement)
            Context.Add(Blocks(0))
            Context.Add(CrossReference)
            ' The value 1200 sets the size 120 named above; 200 is set once the hit test is done.
            CrossReference.FontSize = 1200
            Using Frame As New Bitmap(100, 100), Painter As Graphics = Graphics.FromImage(Frame)
                ' Drawn before DisplayedArea is read, so that the area matches the new size.
                CrossReference.Draw(Context, Painter, 1, False, Color.White)
            End Using
            Dim Corner As Point = CrossReference.GetContextPosition(Context)
            ' The context position offset by DisplayedArea's right and bottom less 20: a point
            ' just inside the far corner of the enlarged text.
            Corner.Offset(CrossReference.DisplayedArea.Right - 20, CrossReference.DisplayedArea.Bottom - 20)
            Assert.Same(CrossReference, CrossReference.HitTest(Context, Corner, Nothing, 1, Nothing))
            CrossReference.FontSize = 200

            ' "Reset link" on the contact: the coil's cross reference shows nothing, and the coil, alone, offers no reset.
            PointAndClick(Fixture.Display(), New Point(150, 150))
            Fixture.Editor.SetRibbon()
            Run(Fixture, "ResetLink")
            ' The contact no longer represents any component, and the coil's cross reference has
            ' nothing left to show.
            Assert.Null(Blocks(1).RepresentedWorkObject)
            Assert.Empty(ShownTexts(Blocks(0)))
            Fixture.Editor.MainEditorContainer.ViewTray.AddView(CType(Sheets(0), VeltaNoGraphicalElement))
            PointAndClick(Fixture.Display(), New Point(150, 150))
            Fixture.Editor.SetRibbon()
            ' The coil, now without a linked block, is not offered ResetLink.
            Assert.False(Offered(Fixture, "ResetLink"))
        End Using
    End Sub

    Private Shared Function Tags(Components As List(Of VeltaNoWorkObject)) As String
        ' Each component's WorkID as shown, with "*" appended when it is frozen, for example
        ' "-K7*".
        Return String.Join(",", Components.Select(Function(Component) Component.WorkIDProperty.GetValue(Component, True) & If(Component.WorkIDFrozen, "*", "")))
    End Function

    <Fact>
    Public Sub ComponentsAreRenumberedByTheirFormatExceptFrozenOnes()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            For Count As Integer = 1 To 3
                Fixture.SelectInTree(Project)
                Run(Fixture, "CreateSubItem|Component")
            Next
            Dim Components As List(Of VeltaNoWorkObject) = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Where(Function(Child) Child.Class.Name = "Component").ToList()
            ' Tags typed by hand, out of the format's order.
            For Each Component As VeltaNoWorkObject In Components
                ' Tags "Pump 0" to "Pump 2", none of which follows the format.
                Component.WorkIDProperty.SetValue(Component, "Pump " & Components.IndexOf(Component), True)
            Next
            Fixture.SelectInTree(Project)
            Run(Fixture, "RenumberComponents")
            ' Renumbering replaces the typed tags with the format's -K1 to -K3, in child order.
            Assert.Equal("-K1,-K2,-K3", Tags(Components))

            Run(Fixture, "ExecuteQuery|Components")
            Fixture.SelectInTree(Components(1))
            ' Freezes the second component's tag; it is then set to -K7 by hand.
            Run(Fixture, "FreezeTasg")
            Components(1).WorkIDProperty.SetValue(Components(1), "-K7", True)
            Fixture.SelectInTree(Project)
            Run(Fixture, "RenumberComponents")
            ' The frozen -K7 is kept, and the others take -K1 and -K2 around it.
            Assert.Equal("-K1,-K7*,-K2", Tags(Components))

            Fixture.SelectInTree(Components(1))
            Run(Fixture, "ThawTags")
            Fixture.SelectInTree(Project)
            Run(Fixture, "RenumberComponents")
            ' Once thawed, the second component is renumbered with the others.
            Assert.Equal("-K1,-K2,-K3", Tags(Components))
        End Using
    End Sub

    Private Shared Function IOList(Owner As VeltaNoWorkObject) As String
        ' The type and tag of each I/O directly under the owner, that is not assigned to a module,
        ' in child order.
        Return String.Join(",", Owner.ChildrenWorkObjects.List.OfType(Of VeltaNoPLCIO).Select(Function(IO) IO.Type & ":" & IO.Tag(True)))
    End Function

    ''' <summary>Answers "Import I/O list" with a file, as the file dialog is answered.</summary>
    Private Shared Sub ImportIOList(Fixture As VeltaNoTestSession, Project As VeltaNoWorkObject, FilePath As String)
        Fixture.SelectInTree(Project)
        Fixture.FileAnswers.Enqueue(FilePath)
        Run(Fixture, "ImportIOList")
    End Sub

    <Fact>
    Public Sub PlcModulesChannelsAndImportedIOsAreAssignedAndUnassigned()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            Run(Fixture, "CreateSubItem|PLC")
            Run(Fixture, "ExecuteQuery|All PLCs")
            Dim Plc As VeltaNoPLC = Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLC))
            For Each AddModule As String In {"AddDIModule", "AddDOModule", "AddAIModule", "AddAOModule"}
                ' The PLC is selected again before each module, so all four go under it in the
                ' order of the calls.
                Fixture.SelectInTree(Plc)
                Run(Fixture, AddModule)
            Next
            Assert.Equal({"DI Module", "DO Module", "AI Module", "AO Module"}, Plc.ChildrenModules.List.Cast(Of VeltaNoPLCModule).Select(Function(PlcModule) PlcModule.Class.Name))

            ' Two input channels, added in the DI module's own view (block generator tools).
            Dim InputModule As VeltaNoPLCModule = Plc.ChildrenModules.List(0)
            Fixture.SelectInTree(InputModule)
            ' The module's own view is opened so that AddDIChannel, a block generator tool, is
            ' offered.
            Run(Fixture, "OpenView")
            Run(Fixture, "AddDIChannel")
            Run(Fixture, "AddDIChannel")
            Assert.Equal({"Digital Input", "Digital Input"}, InputModule.ChildrenIOs.List.Cast(Of VeltaNoPLCIO).Select(Function(Channel) Channel.Type))

            ' The I/O list, as an .xlsx made here and as an .xls (Data/IOList.xls).
            Dim Workbook As String = Path.Combine(Fixture.Folder, "IO list.xlsx")
            Using Book As New ClosedXML.Excel.XLWorkbook()
                Dim Sheet As ClosedXML.Excel.IXLWorksheet = Book.Worksheets.Add("IO list")
                ' A header row and then three I/Os; here the description column is headed
                ' "Description", unlike the refused list in the earlier test.
                Dim Cells As String(,) = {{"I/O Type", "Description"}, {"Digital Input", "Pump running"}, {"Digital Input", "Tank full"}, {"Analog Input", "Tank level"}}
                For Row As Integer = 0 To Cells.GetUpperBound(0)
                    Sheet.Cell(Row + 1, 1).Value = Cells(Row, 0)
                    Sheet.Cell(Row + 1, 2).Value = Cells(Row, 1)
                Next
                Book.SaveAs(Workbook)
            End Using
            ImportIOList(Fixture, Project, Workbook)
            ImportIOList(Fixture, Project, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "IOList.xls"))
            ' The two imports append in order: three I/Os from the .xlsx file, then three from the
            ' .xls file in Data.
            Assert.Equal("Digital Input:Pump running,Digital Input:Tank full,Analog Input:Tank level,Digital Output:Open valve,Digital Output:Close valve,Analog Output:Valve position", IOList(Project))

            ' The first I/O of the list goes to the DI module the user picks among the PLCs.
            Run(Fixture, "ExecuteQuery|UnassignedIOs")
            Fixture.SelectInTree(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLCIO).First())
            Fixture.DialogHandler = Function(Window As Form)
                                        Dim Explorer As GalveLix.VeltaNoExplorerForm = TryCast(Window, GalveLix.VeltaNoExplorerForm)
                                        ' The picker opens on the project: the user shows its PLCs first.
                                        If Explorer IsNot Nothing AndAlso Explorer.MainView.TreeView.RootRow.ExecutedQueries.Count = 0 Then
                                            VeltaNoTestSession.RunRibbonFunction(Explorer, "ExecuteQuery|All PLCs")
                                            If Explorer.MainView.TreeView.RootRow.ExecutedQueries.Count = 0 Then VeltaNoTestSession.RunRibbonFunction(Explorer, "ExecuteQuery|All PLCs")
                                        End If
                                        Return False
                                    End Function
            Fixture.ExplorerAnswers.Enqueue("DI Module")
            Run(Fixture, "cstAssignExistingIOs")
            Fixture.DialogHandler = Nothing
            ' Of the module's two channels, the first now has the tag "Pump running" and the
            ' second has none, so the join ends with a comma.
            Assert.Equal("Pump running,", String.Join(",", InputModule.ChildrenIOs.List.Cast(Of VeltaNoPLCIO).Select(Function(Channel) Channel.Tag(True))))
            ' The assigned I/O is no longer directly under the project.
            Assert.DoesNotContain("Pump running", IOList(Project))

            ' Unassigned again, from the channel's row in the module's view.
            Fixture.SelectInTree(Project)
            Run(Fixture, "ExecuteQuery|All PLCs")
            Fixture.SelectInTree(InputModule)
            Run(Fixture, "OpenView")
            Run(Fixture, "ExecuteQuery|IOs")
            Fixture.SelectRows(Nothing, InputModule.ChildrenIOs.List(0))
            ' Unassigning from the channel's row clears its tag, leaving both channels without
            ' one.
            Run(Fixture, "UnassignIOsFromDevice")
            Assert.Equal(",", String.Join(",", InputModule.ChildrenIOs.List.Cast(Of VeltaNoPLCIO).Select(Function(Channel) Channel.Tag(True))))
            ' The I/O goes back under the project, at the end of its list.
            Assert.EndsWith("Digital Input:Pump running", IOList(Project))
        End Using
    End Sub

    <Fact>
    Public Sub ModuleGraphicalBlocksAreGeneratedPerTheBlocksPerModuleSelector()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            ' A PLC's DI module with four channels; four blocks per module, picked in the selector.
            Dim Blocks As List(Of VeltaNoWorkBlock) = PlcAndTerminalStripJobsTests.ModuleBlocks(Fixture, Fixture.CreateProject(), "FourBlocksPictureBox", "Inputs", "AddDIChannel", "AddDIChannel", "AddDIChannel", "AddDIChannel")
            ' Four channels and four blocks per module give one block per channel, named "Inputs
            ' (n of 4)".
            Assert.Equal({"Inputs (1 of 4)", "Inputs (2 of 4)", "Inputs (3 of 4)", "Inputs (4 of 4)"}, Blocks.Select(Function(Block) Block.Name))
            ' Each saved in the library, for the DI module class.
            Assert.All(Blocks, Sub(Block) Assert.True(File.Exists(Block.GetFullFilePath(Nothing)) AndAlso Block.WorkObjectClass.Name = "DI Module"))
        End Using
    End Sub

    ''' <summary>Moves the mouse over the display, lets it paint (as the screen's next frame), then clicks there.</summary>
    Private Shared Sub PointAndClick(Display As Control, Position As Point)
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Position.X, Position.Y, 0))
        Using Frame As New Bitmap(Display.Width, Display.Height), Painter As Graphics = Graphics.FromImage(Frame)
            ' Painted into a throwaway bitmap the size of the display; only what the paint handler
            ' does to the display counts.
            VeltaNoTestSession.Raise(Display, "OnPaint", New PaintEventArgs(Painter, Display.ClientRectangle))
        End Using
        VeltaNoTestSession.Click(Display, Position)
    End Sub

    <Fact>
    Public Sub OffPageReferencesAreInsertedOnWireEndsLinkedAcrossSheetsAndUnlinked()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            ' The wire the user draws with, in a folder of the library.
            Dim Wire As VeltaNoGraphicalObject = Fixture.LibrarySymbols()(1)

            ' Two sheets, each with a horizontal wire.
            Dim Sheets As New List(Of VeltaNoSheet)
            For Count As Integer = 1 To 2
                Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
                Fixture.PickThumbnail(Wire)
                VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 200))
                VeltaNoTestSession.Click(Fixture.Display(), New Point(300, 200))
                ' Each sheet holds exactly one connection after the two clicks.
                Assert.Single(Sheet.Children.List.OfType(Of VeltaNoConnection))
                ' The sheet item itself is selected and events are run before the next sheet or
                ' the LinkOPRs call.
                Fixture.Display().RootGraphicalEditorItem.Selected = True
                Application.DoEvents()
                Sheets.Add(Sheet)
            Next

            ' "Insert and link OPRs": a click at the first sheet's wire end, then (its tab shown) at the second's.
            Run(Fixture, "LinkOPRs")
            Dim OPRs As New List(Of VeltaNoOPR)
            For Each Sheet As VeltaNoSheet In Sheets
                Fixture.Editor.MainEditorContainer.ViewTray.AddView(CType(Sheet, VeltaNoGraphicalElement))
                ' The click is at X 300, the wire's right end, where a "Horizontal-Right OPR" is
                ' inserted.
                PointAndClick(Fixture.Display(), New Point(300, 200))
                Dim Inserted As VeltaNoOPR = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoOPR))
                Assert.Equal("Horizontal-Right OPR", Inserted.Class.Name)
                OPRs.Add(Inserted)
            Next
            ' The link goes both ways: each OPR lists the other.
            Assert.True(OPRs(0).LinkedOPRs.List.Contains(OPRs(1)))
            Assert.True(OPRs(1).LinkedOPRs.List.Contains(OPRs(0)))

            ' A rubber band around the OPR selects it: "Navigate" shows the linked OPR's sheet, where that OPR is unlinked.
            Run(Fixture, "LinkOPRs")
            ' The second sheet is still shown, so the band selects its OPR; Navigate then shows
            ' the first sheet.
            SelectAround(Fixture, New Point(300, 200))
            Run(Fixture, "Navigate")
            Assert.Same(Sheets(0), Fixture.Display().RootGraphicalEditorItem.SourceVeltaNoGraphicalElement)
            SelectAround(Fixture, New Point(300, 200))
            Run(Fixture, "UnlinkOPRs")
            ' Unlinking from one side leaves neither OPR with a link.
            Assert.Equal(0, OPRs(0).LinkedOPRs.Count + OPRs(1).LinkedOPRs.Count)
        End Using
    End Sub

    ''' <summary>A rubber band drawn on the display around a point (15 pixels each way).</summary>
    Private Shared Sub SelectAround(Fixture As VeltaNoTestSession, Centre As Point)
        Dim Display As GalveLix.VeltaNoGraphicalDisplay = Fixture.Display()
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Centre.X - 15, Centre.Y - 15, 0))
        ' Pressed at the top-left corner, moved through the centre to the bottom-right and
        ' released there: a 30-pixel square band.
        VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Centre.X - 15, Centre.Y - 15, 0))
        ' Capture is set by hand while the moves are raised, as a real press would hold the mouse.
        Display.Capture = True
        For Each Corner As Point In {Centre, New Point(Centre.X + 15, Centre.Y + 15)}
            VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, Corner.X, Corner.Y, 0))
        Next
        Display.Capture = False
        VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Centre.X + 15, Centre.Y + 15, 0))
        Application.DoEvents()
        ' The ribbon is rebuilt for the new selection before the next Run.
        Fixture.Editor.SetRibbon()
    End Sub

End Class
