' Drives the editor the way a user would and checks what reaches the model. It covers explorer
' queries, grid editing, CSV and Excel exports, list and pin-out blocks, and printing. Setup
' helpers build a project with locations or sheets and open the "Location list" grid. Mouse input
' is simulated by raising the tree view's or display's protected handlers through
' VeltaNoTestSession.Raise in the order WinForms uses, followed by Application.DoEvents. Dialogs
' are answered from the fixture's answer queues or from a DialogHandler callback, and each test
' owns its VeltaNoTestSession inside a Using block. Results are read back from objects, written
' CSV files, workbooks opened with ClosedXML, and printed pages rendered to bitmaps.
Imports ElviNo
Imports GalveLix
Imports ClosedXML.Excel

''' <summary>
''' Explorer queries, grid editing, CSV and Excel exports, list blocks and printing, run
''' from the editor behind the licence check on a project holding two locations.
''' </summary>
Public Class ExplorerGridExportJobsTests

    ''' <summary>
    ''' Opens the editor on a new project holding two locations, made from the ribbon; the Project
    ''' class carries the user's own grid query "Location list".
    ''' </summary>
    Private Shared Function StartOnProjectWithTwoLocations(Fixture As VeltaNoTestSession) As VeltaNoWorkObject
        ' The query is added to the environment's Project class before the editor opens and before
        ' any project exists, so the project made next already carries it.
        Fixture.Start()
        Fixture.Session.Environment(True).GetClassByName("Project").AddExplorerQuery("Location list", "GetAllLocations", "Locations of the project", "", True)
        Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
        VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
        ' Single fails unless the ribbon made exactly one project, so later helpers can take it
        ' without searching.
        Dim Project As VeltaNoWorkObject = Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).Single
        ' The project is selected again before each "CreateSubItem|Location", so both locations
        ' are made under it. Tests rely on this when they compare the project's children with the
        ' grid rows.
        For Each Location As Integer In {1, 2}
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Location")
        Next
        Return Project
    End Function

    ''' <summary>
    ''' Runs the grid query "Location list" on the selected project: it opens in a new tab, where
    ''' the user clicks the project row's arrow, then the first location's row.
    ''' </summary>
    Private Shared Function OpenLocationList(Fixture As VeltaNoTestSession, Project As VeltaNoWorkObject) As VeltaNoGridRowExecutedQuery
        Fixture.SelectInTree(Project)
        ' The custom grid query opens in a tab of its own, so the active view is read only after
        ' the ribbon call.
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|Location list")
        Dim Tab As VeltaNoView = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView
        ' Clicking the expand icon of the root row (the project) is what makes the query's rows
        ' appear under it.
        ClickIn(Tab.TreeView.RootRow.RowHeader.ExpandIconArea, Tab.TreeView)
        ' Single requires the root row to carry exactly one executed query, the one just run.
        Dim Grid As VeltaNoGridRowExecutedQuery = Tab.TreeView.RootRow.ExecutedQueries.Single
        ' The first location row is clicked, so a location row is the selection when the helper
        ' returns.
        ClickOn(Grid.Rows(0).RowHeader, Tab.TreeView)
        Return Grid
    End Function

    ''' <summary>A left click in the middle of a grid item (or area), raised on the tree view as WinForms raises it.</summary>
    Private Shared Sub ClickOn(Item As IVeltaNoTreeViewItem, TreeView As VeltaNoTreeView)
        ' The item's bounds are copied into a Rectangle so ClickIn can aim at its centre.
        ClickIn(New Rectangle(Item.Left, Item.Top, Item.Width, Item.Height), TreeView)
    End Sub

    Private Shared Sub ClickIn(Area As Rectangle, TreeView As VeltaNoTreeView)
        ' Integer division picks the centre. The tree view's VerticalOffSet is subtracted from the
        ' item's Top so the point lands where the item is drawn in a scrolled view. Example: for
        ' an area at (10, 20) of size 100×16 with an offset of 5, the point is (10 + 50, 20 + 8 −
        ' 5) = (60, 23).
        Dim Middle As New Point(Area.Left + Area.Width \ 2, Area.Top + Area.Height \ 2 - TreeView.VerticalOffSet)
        ' A move with no button comes first, so the tree view knows which item is under the
        ' pointer before the press.
        VeltaNoTestSession.Raise(TreeView, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Middle.X, Middle.Y, 0))
        ' Down, click and up carry the left button and a click count of 1. They are raised in the
        ' same order WinForms raises them for a real click.
        VeltaNoTestSession.Raise(TreeView, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        ' Pumps queued messages so that anything the handlers post, such as an opened editor, is
        ' done before the caller looks.
        Application.DoEvents()
    End Sub

    ''' <summary>A double click on a grid item selects it (the first click opens a text cell's editor).</summary>
    Private Shared Sub DoubleClickOn(Item As IVeltaNoTreeViewItem, TreeView As VeltaNoTreeView)
        ' The first click goes through ClickOn, so a text cell's editor opens just as it would for
        ' a single click. The double-click event then follows on the same item.
        ClickOn(Item, TreeView)
        VeltaNoTestSession.Raise(TreeView, "OnDoubleClick", EventArgs.Empty)
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks a cell, types a value in the text value editor it opens and presses Enter.</summary>
    Private Shared Sub TypeInCell(Cell As VeltaNoGridCell, Text As String)
        ' A single click on a text cell is expected to open the tree view's shared
        ' TextValueEditor.
        ClickOn(Cell, Cell.ParentTreeView)
        Dim TextEditor As VeltaNoTextValueEditor = Cell.ParentTreeView.TextValueEditor
        ' Fails at once if the click did not open the editor, rather than typing into a hidden
        ' box.
        Assert.True(TextEditor.Visible)
        TextEditor.TextBox.Text = Text
        ' Enter is raised on the text box itself to commit the typed text to the cell's value.
        VeltaNoTestSession.Raise(TextEditor.TextBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Application.DoEvents()
    End Sub

    Private Shared Function ValueOf(Source As VeltaNoObject, Query As String) As String
        ' Runs the query path (for example "Description") on the object against a blank query
        ' result and returns its displayed text. Tests compare this text with what the user typed.
        Return Source.ExecuteQuery(Query, VeltaNoQueryResult.GetBlankQueryResult).DisplayedString
    End Function

    Private Shared Function DescriptionCell(Row As VeltaNoGridRow) As VeltaNoGridCell
        ' Looks the cell up by the value holder it shows, not by column position, so moved or
        ' hidden columns do not change which cell is found.
        Return Row.GetCellFromValueHolderName("Description")
    End Function

    <Fact>
    Public Sub NativeQueryTogglesAndCustomGridQueryOpensInANewTab()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim MainView As VeltaNoView = Fixture.Editor.MainEditorContainer.MainView
            ' Single on the main view's only executed query and its rows asserts that the project
            ' is the tree's one row.
            Dim ProjectRow As VeltaNoGridRow = MainView.TreeView.RootRow.ExecutedQueries.Single.Rows.Single

            Fixture.SelectInTree(Project)
            ' The native query "All Locations" runs inside the main view, under the project row,
            ' rather than in a new tab.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|All Locations")
            Dim Native As VeltaNoGridRowExecutedQuery = ProjectRow.ExecutedQueries.Single
            Assert.Equal("All Locations", Native.SourceQuery.Name)
            Assert.Equal(2, Native.Rows.Count)
            ' Every row's source object must be a VeltaNoLocation, so the two rows are the two
            ' locations and no other children.
            Assert.True(Native.Rows.All(Function(Row) TypeOf Row.SourceVeltaNoObject Is VeltaNoLocation))
            ' A second click on the lit item takes the query's rows away again.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|All Locations")
            Assert.Empty(ProjectRow.ExecutedQueries)

            Dim Custom As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            ' The custom query must have switched the active view away from the main view.
            Assert.False(MainView Is Fixture.Editor.MainEditorContainer.ViewTray.ActiveView)
            Assert.True(Project Is Custom.ParentRow.SourceVeltaNoObject)
            Assert.Equal(VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow, Custom.RowDisplayType)
            ' The grid rows must follow the project's children in the same order, one row for each
            ' child.
            Assert.True(Project.ChildrenWorkObjects.List.Cast(Of VeltaNoObject).SequenceEqual(Custom.Rows.Select(Function(Row) Row.SourceVeltaNoObject)))
        End Using
    End Sub

    <Fact>
    Public Sub ClassPickedInTheExplorerOpensOnOkAndNothingOpensOnCancel()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
            ' The list of tabs is held by reference, so its count can be compared after the
            ' cancelled explorer.
            Dim Tabs As List(Of VeltaNoViewTab) = Editor.MainEditorContainer.ViewTray.ViewTabTray.Tabs

            ' The environment's work field classes, in a modal explorer: the user picks Component, OK.
            Fixture.ExplorerAnswers.Enqueue("Component")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            ' ClosedWindows records each closed window as "type: title". Here the explorer is
            ' recorded with the picked class in its title.
            Assert.Contains("VeltaNoExplorerForm: Component", Fixture.ClosedWindows)
            Dim Opened As VeltaNoObject = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject
            ' The opened view's root must be the very class object of the environment. The message
            ' shows the root's type and label if it is not.
            Assert.True(Opened Is Fixture.Session.Environment(True).GetClassByName("Component"), Opened.GetType.Name & " " & Opened.DisplayedLabel)

            Dim TabCount As Integer = Tabs.Count
            ' With no answer queued, this handler runs "CancelSelection" on the explorer. It
            ' returns True only for explorer windows, leaving any other window to other handling.
            Fixture.DialogHandler = Function(Window As Form)
                                        If TypeOf Window Is VeltaNoExplorerForm Then VeltaNoTestSession.RunRibbonFunction(CType(Window, VeltaNoForm), "CancelSelection")
                                        Return TypeOf Window Is VeltaNoExplorerForm
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            ' Cancelling must add no tab.
            Assert.Equal(TabCount, Tabs.Count)
            ' No explorer form may stay open once it is cancelled.
            Assert.Empty(Application.OpenForms.OfType(Of VeltaNoExplorerForm))
        End Using
    End Sub

    <Fact>
    Public Sub ExploredProjectOpensInANewEditorTabFromTheExplorer()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Explored As VeltaNoObject = Nothing
            ' The handler records which object the explorer was opened on, then runs "OpenView"
            ' from inside it.
            Fixture.DialogHandler = Function(Window As Form)
                                        Dim Explorer As VeltaNoExplorerForm = TryCast(Window, VeltaNoExplorerForm)
                                        If Explorer Is Nothing Then Return False
                                        Explored = Explorer.MainView.TreeView.RootRow.SourceVeltaNoObject
                                        VeltaNoTestSession.RunRibbonFunction(Explorer, "OpenView")
                                        Return True
                                    End Function
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Explore")
            Assert.True(Project Is Explored)
            ' "OpenView" must close the explorer.
            Assert.Empty(Application.OpenForms.OfType(Of VeltaNoExplorerForm))
            Dim Opened As VeltaNoView = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView
            ' The project opens in a new tab, not in the main view.
            Assert.False(Opened Is Fixture.Editor.MainEditorContainer.MainView)
            Assert.True(Opened.RootObject Is Project)
        End Using
    End Sub

    <Fact>
    Public Sub ValueQuestionAnswersWithTheRowPickedInItsQueryAndNothingWhenClosed()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            ' Only the second location gets a name, so the label "Location (Pump house)" picks out
            ' one row among the two.
            TypeInCell(Grid.Rows(1).GetCellFromValueHolderName("Name"), "Pump house")
            ' The explorer asks with the project's query "Location list"; the user picks the named location, OK.
            Fixture.ExplorerAnswers.Enqueue("Location (Pump house)")
            ' GetUserInput returns the picked row's label.
            Assert.Equal("Location (Pump house)", Fixture.Session.GetUserInput(Project, "Location list", "Location:", "None"))
            ' Closed without OK: no value.
            Assert.Null(Fixture.Session.GetUserInput(Project, "Location list", "Location:", "None"))
            Assert.Equal("VeltaNoExplorerForm: VeltaNo Explorer", Fixture.ClosedWindows.Last)
        End Using
    End Sub

    <Fact>
    Public Sub QueryCellTakesTheNameTheUserTypesAndATakenNameIsAskedAgain()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            ' The project's class in a tab, its native query "Explorer queries" run on it.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExploreClass")
            Dim ClassTree As VeltaNoTreeView = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView.TreeView
            Assert.True(ClassTree.RootRow.SourceVeltaNoObject Is Project.Class)
            ' The class row is clicked so that the next ribbon function runs its native query on
            ' the class.
            ClickOn(ClassTree.RootRow.RowHeader, ClassTree)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|Explorer queries")
            ' Of the class's explorer queries, the row labelled "Location list" is the one added
            ' during setup.
            Dim QueryRow As VeltaNoGridRow = ClassTree.RootRow.ExecutedQueries.Single.Rows.Single(Function(Row) Row.SourceVeltaNoObject.DisplayedLabel = "Location list")
            ' Selecting the query row gives "CreateQueryCell" its target.
            ClickOn(QueryRow.RowHeader, ClassTree)
            Dim LocationList As VeltaNoExplorerQuery = CType(QueryRow.SourceVeltaNoObject, VeltaNoExplorerQuery)

            Fixture.Answers.Enqueue("Summary")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateQueryCell")
            ' The first name is free, so exactly one query cell named "Summary" now exists.
            Assert.Equal({"Summary"}, LocationList.QueryCells.List.Cast(Of VeltaNoExplorerQueryCell).Select(Function(Cell) Cell.Name))

            ' The same name again: a warning, the question again (cancelled), no second cell.
            Fixture.ClosedWindows.Clear()
            Fixture.Answers.Enqueue("Summary")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateQueryCell")
            ' Three windows close in turn: the name prompt, a warning for the taken name, and the
            ' prompt shown again. That second prompt gets no queued answer.
            Assert.Equal({"frmUserInput: Enter name for new Query cell:", "VeltaNoMessageBox: VeltaNo Electrical", "frmUserInput: VeltaNo Electrical"}, Fixture.ClosedWindows)
            ' The rejected name must not add a cell, so the count stays at one.
            Assert.Single(LocationList.QueryCells.List)
        End Using
    End Sub

    <Fact>
    Public Sub ValuesTypedCopiedPastedAndDeletedInTheGridReachTheLocations()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            ' Both rows are held for the whole test, and their source locations are read back
            ' through ValueOf.
            Dim First As VeltaNoGridRow = Grid.Rows(0), Second As VeltaNoGridRow = Grid.Rows(1)

            TypeInCell(DescriptionCell(First), "Control room")
            Assert.Equal("Control room", ValueOf(First.SourceVeltaNoObject, "Description"))

            ' A double click selects the cell, so "Copy" copies the cell's value rather than text
            ' in an open editor.
            DoubleClickOn(DescriptionCell(First), Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Copy")
            DoubleClickOn(DescriptionCell(Second), Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Paste")
            ' Paste writes the copied value into the second location.
            Assert.Equal("Control room", ValueOf(Second.SourceVeltaNoObject, "Description"))

            ' Delete acts on the cell still selected by the paste, the second one. The first
            ' location keeps "Control room", as the next two asserts show.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Delete")
            Assert.Equal("", ValueOf(Second.SourceVeltaNoObject, "Description"))
            Assert.Equal("Control room", ValueOf(First.SourceVeltaNoObject, "Description"))

            ' Cut empties the first cell; its value is pasted back in the second.
            DoubleClickOn(DescriptionCell(First), Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Cut")
            ' Cut empties the source at once, before any paste, yet the clipboard keeps the value
            ' for the paste that follows.
            Assert.Equal("", ValueOf(First.SourceVeltaNoObject, "Description"))
            DoubleClickOn(DescriptionCell(Second), Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Paste")
            Assert.Equal("Control room", ValueOf(Second.SourceVeltaNoObject, "Description"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteOnSeveralCellsLeavesTheReadOnlyOnes()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            Dim First As VeltaNoGridRow = Grid.Rows(0), Second As VeltaNoGridRow = Grid.Rows(1)
            ' A value that holds a query shows its result and is read-only in the grid.
            TypeInCell(DescriptionCell(First), "<r:Name>")
            TypeInCell(DescriptionCell(Second), "Pump house")
            Assert.True(DescriptionCell(First).ReadOnly)

            DoubleClickOn(DescriptionCell(First), Grid.ParentTreeView)
            ' The second cell is added to the selection that holds the first, so Delete runs on
            ' both cells.
            Fixture.Editor.AddToSelectedItems(DescriptionCell(Second), False, True)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Delete")
            ' The writable cell is emptied.
            Assert.Equal("", ValueOf(Second.SourceVeltaNoObject, "Description"))
            ' The read-only cell keeps its value. It is read raw through its value holder, because
            ' ValueOf would return the query's result instead of "<r:Name>".
            Assert.Equal("<r:Name>", DescriptionCell(First).SourceVeltaNoValueHolder.GetValue(First.SourceVeltaNoObject, False))
        End Using
    End Sub

    <Fact>
    Public Sub ShiftClickOnACellAboveSelectsTheCellsBetween()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Fixture.SelectInTree(Project)
            ' A third location is made, so there is a cell between the two that are clicked.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSubItem|Location")
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            ' One Description cell per grid row, in row order. Index 2 is the third location and 0
            ' is the first.
            Dim Cells As List(Of VeltaNoGridCell) = Grid.Rows.Select(Function(Row) DescriptionCell(Row)).ToList()
            ' The third row's cell, then with Shift held the first row's: the second fills the range.
            DoubleClickOn(Cells(2), Grid.ParentTreeView)
            ' xdotool presses Shift at the display-server level rather than through a raised
            ' event, so the editor sees Shift held when the cell is added.
            Process.Start("xdotool", "keydown shift").WaitForExit()
            ' The pause, with events pumped on both sides, gives the key press time to arrive
            ' before the selection call.
            Application.DoEvents() : Threading.Thread.Sleep(300) : Application.DoEvents()
            Try
                Fixture.Editor.AddToSelectedItems(Cells(0))
            Finally
                Process.Start("xdotool", "keyup shift").WaitForExit()
                Application.DoEvents() : Threading.Thread.Sleep(300) : Application.DoEvents()
            End Try
            ' Guards the range: three cells must exist for the middle one to be meaningful.
            Assert.Equal(3, Cells.Count)
            ' All three cells must be selected: the two clicked and the middle one filled in by
            ' the range.
            Assert.True(Cells.All(Function(Cell) Fixture.Editor.SelectedVeltaNoUIItems.InnerList.Contains(Cell)))
        End Using
    End Sub

    <Fact>
    Public Sub TerminalStripViewOpensForASelectionStartingWithATerminal()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Location")
            ' A terminal symbol (a "Junction" group of two points) drawn into a library folder.
            Dim Folder As New VeltaNoLibraryFolder(Editor.MainEditorContainer.LibraryEditor.CurrentLibrary, "Terminals")
            Dim Symbol As New VeltaNoGraphicalTerminalJunction(Folder, Nothing, Nothing)
            ' The rectangle is the symbol's drawn frame, and it is a child of the symbol.
            Dim Frame As New VeltaNoRectangleObject(Symbol, New Point(-300, -300), New Point(600, 600))
            ' The symbol's work object class is set to "Terminal junction", so placing it yields a
            ' terminal.
            Symbol.WorkObjectClass = Fixture.Session.Environment(True).GetClassByName("Terminal junction")
            Dim Group As New VeltaNoConnectionPointGroup(Symbol, "Junction")
            ' Two connection points at x = −200 and x = 200, each linked to the "Junction" group
            ' through a "GroupedIn" link.
            For Each X As Integer In {-200, 200}
                Dim Point As New VeltaNoConnectionPoint(Symbol, X, 0)
                Point.LinkWith(Group, "GroupedIn")
            Next
            ' The motor is the library's first symbol. It is placed next to the terminal so the
            ' selection mixes the two.
            Dim Motor As VeltaNoGraphicalObject = Fixture.LibrarySymbols()(0)
            Folder.Expanded = True
            ' The folder is expanded and the thumbnail viewer reset before any thumbnail is
            ' picked.
            Editor.MainEditorContainer.LibraryEditor.SetThumbnailViewer(Nothing)
            Application.DoEvents()
            ' Placed on a sheet with a motor; the terminal clicked first, the motor added after.
            Fixture.CreateSheet(Project)
            Dim Selected As New List(Of IVeltaNoUIItem)
            For Each Place As Point In {New Point(150, 150), New Point(350, 150)}
                ' The first place (x = 150) gets the terminal symbol and the second (x = 350) gets
                ' the motor.
                Fixture.PickThumbnail(If(Place.X = 150, CType(Symbol, VeltaNoGraphicalObject), Motor))
                VeltaNoTestSession.Click(Fixture.Display(), Place)
            Next
            VeltaNoTestSession.RunRibbonFunction(Editor, "SelectionMode")
            For Each Place As Point In {New Point(150, 150), New Point(350, 150)}
                VeltaNoTestSession.Click(Fixture.Display(), Place)
                ' Each click in selection mode leaves the clicked item first in the selection, and
                ' it is stored in click order.
                Selected.Add(Editor.SelectedVeltaNoUIItems.InnerList(0))
            Next
            ' The terminal is added first, then the motor is added to it, so the selection starts
            ' with the terminal.
            Editor.AddToSelectedItems(Selected(0), True)
            Editor.AddToSelectedItems(Selected(1), True, True)
            ' The first selected item must be the terminal. Its represented junction leads to the
            ' strip that the view must open.
            Dim Terminal As VeltaNoGraphicalTerminalJunction = Assert.IsType(Of VeltaNoGraphicalTerminalJunction)(Editor.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject)
            Assert.Equal(2, Editor.SelectedVeltaNoUIItems.Count)
            Editor.OpenTerminalStripView()
            ' The new view's root is the terminal strip of the junction the terminal represents.
            Assert.Same(Terminal.RepresentedJunction.ParentTerminalStrip, Editor.MainEditorContainer.ViewTray.ActiveView.RootObject)
        End Using
    End Sub

    <Fact>
    Public Sub NavigateOpensTheSheetOfTheComponentsSymbolAndWarnsWhenItHasNone()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            ' The component symbol of the library, clicked in the library editor, then on the sheet.
            Fixture.PickThumbnail(Fixture.LibrarySymbols()(0))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 150))
            ' Single asserts that the click placed exactly one work block on the sheet. Its
            ' represented work object is the placed component.
            Dim Block As VeltaNoWorkBlock = Sheet.Children.List.OfType(Of VeltaNoWorkBlock).Single
            ' A second component, made in the tree, has no symbol.
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Component")
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Components")
            ' Of the project's components, the one that is not the placed block's is the one made
            ' in the tree, with no symbol.
            Dim Unplaced As VeltaNoWorkObject = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Single(Function(Child) Child.Class.Name = "Component" AndAlso Child IsNot Block.RepresentedWorkObject)

            ' The component class in a tab of its own hides the sheet.
            Fixture.SelectInTree(Unplaced)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExploreClass")
            Dim ClassView As VeltaNoView = Editor.MainEditorContainer.ViewTray.ActiveView
            ' The class tab now covers the sheet, so bringing the sheet to the front can be seen
            ' afterwards.
            Assert.False(ClassView.RootObject Is Sheet)

            ' No symbol to go to: a warning, the view stays.
            Fixture.ClosedWindows.Clear()
            Fixture.SelectInTree(Unplaced)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Navigate")
            Assert.Equal({"VeltaNoMessageBox: VeltaNo Electrical"}, Fixture.ClosedWindows)
            Assert.True(Editor.MainEditorContainer.ViewTray.ActiveView Is ClassView)
            ' The placed component: its sheet comes to the front.
            Fixture.SelectInTree(Block.RepresentedWorkObject)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Navigate")
            Assert.True(Editor.MainEditorContainer.ViewTray.ActiveView.RootObject Is Sheet)
        End Using
    End Sub

    <Fact>
    Public Sub RowDroppedAboveAnotherReordersTheLocations()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            Dim TreeView As VeltaNoTreeView = Grid.ParentTreeView
            Dim Second As VeltaNoObject = Grid.Rows(1).SourceVeltaNoObject
            ' The row being moved is selected first by clicking its header.
            ClickOn(Grid.Rows(1).RowHeader, TreeView)
            ' Dragged by its header onto the top edge of the first row, as WinForms raises a drop.
            Fixture.Session.DraggedGridItem = Grid.Rows(1).RowHeader
            ' Drag event coordinates are in screen space, so the tree view's origin is turned into
            ' screen coordinates.
            Dim Origin As Point = TreeView.PointToScreen(TreeView.Location)
            ' The drop point sits 5 pixels into the first row's header at its top edge, shifted by
            ' the scroll offset. Key state 1 is the left mouse button, and every effect is
            ' allowed.
            Dim Drop As New DragEventArgs(New DataObject, 1, Origin.X + Grid.Rows(0).RowHeader.Left + 5, Origin.Y + Grid.Rows(0).RowHeader.Top - TreeView.VerticalOffSet, DragDropEffects.All, DragDropEffects.None)
            ' DragOver is raised before DragDrop with the same arguments, as WinForms does.
            VeltaNoTestSession.Raise(TreeView, "OnDragOver", Drop)
            VeltaNoTestSession.Raise(TreeView, "OnDragDrop", Drop)
            Assert.True(Project.ChildrenWorkObjects.List(0) Is Second)
            ' The grid is read again through the tree view's root row, so the new order must show
            ' in the grid too, not only in the project.
            Assert.True(Grid.ParentTreeView.RootRow.ExecutedQueries.Single.Rows(0).SourceVeltaNoObject Is Second)
        End Using
    End Sub

    <Fact>
    Public Sub CsvExportHoldsTheRowsAndTheColumnsAsTheUserMovedAndHidThem()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            TypeInCell(DescriptionCell(Grid.Rows(0)), "Control room")
            TypeInCell(DescriptionCell(Grid.Rows(1)), "Pump house")
            ' Clicking a column's header area selects that column for the column ribbon functions.
            ClickIn(Grid.Columns("Stored order number").HeaderArea, Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Hide Column")
            ClickIn(Grid.Columns("Description").HeaderArea, Grid.ParentTreeView)
            ' "Move Column Left" acts on the Description column, which was just selected.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Move Column Left")

            Dim CsvFile As String = Path.Combine(Fixture.Folder, "Locations.csv")
            ' The queued path answers the save-file question asked by the CSV export.
            Fixture.FileAnswers.Enqueue(CsvFile)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateCSVExport")

            ' The expected columns are the grid's shown columns sorted by Index. The file must
            ' match the grid as the user left it.
            Dim Shown As List(Of String) = Grid.Columns.Values.Where(Function(Column) Not Column.Hidden).OrderBy(Function(Column) Column.Index).Select(Function(Column) Column.Name).ToList
            Assert.DoesNotContain("Stored order number", Shown)
            Assert.Equal("Description", Shown(0))
            Dim Lines As String() = File.ReadAllLines(CsvFile)
            ' Three lines: a header and one line for each location.
            Assert.Equal(3, Lines.Length)
            ' The header quotes each shown column name and joins them with commas, with no spaces.
            Assert.Equal(String.Join(",", Shown.Select(Function(Name) """" & Name & """")), Lines(0))
            Dim DescriptionField As Integer = Shown.IndexOf("Description")
            ' Splitting on commas finds the right field only because none of the typed values
            ' holds a comma.
            Assert.Equal("""Control room""", Lines(1).Split(","c)(DescriptionField))
            Assert.Equal("""Pump house""", Lines(2).Split(","c)(DescriptionField))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelExportFillsACopyOfTheQuerysTemplate()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            TypeInCell(DescriptionCell(Grid.Rows(0)), "Control room")
            TypeInCell(DescriptionCell(Grid.Rows(1)), "Pump house")
            ' The query's export settings: a template, the grid from B4, the descriptions in A2.
            Dim Template As String = Path.Combine(Fixture.Folder, "Location report.xlsx")
            Using Book As New XLWorkbook
                ' The template holds just one sheet, "Report", with a title in A1, so the export
                ' must keep it and fill a copy.
                Book.AddWorksheet("Report").Cell("A1").Value = "Location report"
                Book.SaveAs(Template)
            End Using
            ' The query's Excel export settings are created on the grid's source query, so the
            ' ribbon export run next uses them.
            Dim Settings As VeltaNoExcelExport = CType(Grid.SourceQuery.CreateExportFormat(VeltaNoExplorerQuery.ExportTypes.Excel), VeltaNoExcelExport)
            Settings.TemplateFile = Template
            Settings.StartCell = "B4"
            Dim Summary As VeltaNoExcelCellValue = Settings.CreateCellValue()
            Summary.CellAddress = "A2"
            ' The cell value is a query path. Its result, each location's description, goes into
            ' A2.
            Summary.CellValue = "GetAllLocations.Description"

            ' Asserted first, so a machine without Excel fails here rather than inside the export.
            Assert.True(VeltaNoExcelApplication.IsExcelInstalled)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateExcelExport")
            ' The written file is found as the full name of the workbook active in the Excel
            ' application after the export.
            Dim Written As String = CType(VeltaNoExcelApplication.ExcelApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.FullName
            Try
                Using Book As New XLWorkbook(Written)
                    Dim Sheet As IXLWorksheet = Book.Worksheet("Report")
                    Assert.Equal("Location report", Sheet.Cell("A1").GetString)
                    ' Carriage returns are removed from the expected text before it is compared
                    ' with A2.
                    Assert.Equal(ValueOf(Project, "GetAllLocations.Description").Replace(vbCr, ""), Sheet.Cell("A2").GetString)
                    ' The grid starts at column B (2), and a column's Index counts from there.
                    ' Example: an Index of 1 gives column 3, which is C.
                    Dim DescriptionColumn As Integer = 2 + Grid.Columns("Description").Index
                    ' Row 4 is the start cell's row and holds the headers.
                    Assert.Equal("Description", Sheet.Cell(4, DescriptionColumn).GetString)
                    Assert.Equal("Control room", Sheet.Cell(5, DescriptionColumn).GetString)
                    Assert.Equal("Pump house", Sheet.Cell(6, DescriptionColumn).GetString)
                    ' The data rows are 5 and 6, one per location. Row 7 must be empty, so nothing
                    ' is written past the grid.
                    Assert.True(Sheet.Cell(7, DescriptionColumn).IsEmpty)
                End Using
            Finally
                ' The workbook is deleted even when an assert fails, so no exported file is left
                ' behind.
                File.Delete(Written)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The export a grid row runs (GenerateExportDocument on the row's object) for a query that
    ''' finds nothing, with a template file that has been moved away: the cell values are written in
    ''' a blank workbook, with no grid. The CSV export of that query writes an empty file.
    ''' </summary>
    <Fact>
    Public Sub ExportsOfAQueryWithoutResultsWriteNoGridAndExcelUsesABlankBookWhenTheTemplateIsGone()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            ' No location is created, so the query "GetAllLocations" finds nothing.
            Dim Query As VeltaNoExplorerQuery = Fixture.Session.Environment(True).GetClassByName("Project").AddExplorerQuery("Location list", "GetAllLocations", "Locations of the project", "", True)
            VeltaNoTestSession.RunRibbonFunction(Fixture.OpenEditor(), "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).Single
            Dim Settings As VeltaNoExcelExport = CType(Query.CreateExportFormat(VeltaNoExplorerQuery.ExportTypes.Excel), VeltaNoExcelExport)
            ' This path is only combined, never written, so the template file does not exist when
            ' the export runs.
            Settings.TemplateFile = Path.Combine(Fixture.Folder, "Moved report.xlsx")
            Settings.StartCell = "B4"
            Dim Summary As VeltaNoExcelCellValue = Settings.CreateCellValue()
            Summary.CellAddress = "A2"
            ' "Class.Name" on the project reads "Project", which is the text checked in A2.
            Summary.CellValue = "Class.Name"

            ' The export is run directly on the project, as a grid row runs it, not through the
            ' ribbon.
            Settings.GenerateExportDocument(Project)
            Dim Written As String = CType(VeltaNoExcelApplication.ExcelApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.FullName
            Try
                Using Book As New XLWorkbook(Written)
                    ' The blank workbook must hold exactly one sheet.
                    Dim Sheet As IXLWorksheet = Book.Worksheets.Single
                    Assert.Equal("Project", Sheet.Cell("A2").GetString)
                    ' B4, the start cell, stays empty because there are no rows to write a grid
                    ' from.
                    Assert.True(Sheet.Cell("B4").IsEmpty)
                End Using
            Finally
                File.Delete(Written)
            End Try

            Dim CsvFile As String = Path.Combine(Fixture.Folder, "Locations.csv")
            ' The queued path answers the CSV export's save question.
            Fixture.FileAnswers.Enqueue(CsvFile)
            Query.CreateExportFormat(VeltaNoExplorerQuery.ExportTypes.CSV).GenerateExportDocument(Project)
            ' An empty result gives an empty file, without even a header line.
            Assert.Equal("", File.ReadAllText(CsvFile))
        End Using
    End Sub

    ''' <summary>
    ''' A project with an A3 sheet and an A4 sheet holding a red rectangle (drawn with the mouse),
    ''' both made with "CreateSheet" and its size explorer; the A4 sheet's tab is left active.
    ''' </summary>
    Private Shared Function StartOnProjectWithTwoSheets(Fixture As VeltaNoTestSession) As VeltaNoWorkObject
        Fixture.Start()
        VeltaNoTestSession.RunRibbonFunction(Fixture.OpenEditor(), "CreateSubItem|Project")
        Dim Project As VeltaNoWorkObject = Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).Single
        ' Each "CreateSheet" asks for the size through the explorer. A3 is made first and A4
        ' second, so the A4 sheet ends up shown.
        For Each Size As String In {"A3", "A4"}
            Fixture.SelectInTree(Project)
            Fixture.ExplorerAnswers.Enqueue(Size)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSheet")
        Next
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateRectangle")
        ' The two clicks place opposite corners of the rectangle, at (100, 100) and (300, 200).
        VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 100))
        VeltaNoTestSession.Click(Fixture.Display(), New Point(300, 200))
        ' Selection mode is restored so the rectangle tool does not stay armed for later clicks.
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
        ' The sheet shown on the display is the A4 one, the last created, and its one rectangle is
        ' drawn red.
        Dim Sheet As VeltaNoSheet = CType(Fixture.Display().SourceVeltaNoObject, VeltaNoSheet)
        Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Single.DrawingLineColor = Color.Red
        Return Project
    End Function

    ''' <summary>
    ''' Counts a pixel as red when red exceeds both green and blue by more than 15. Example: (200,
    ''' 40, 40) is red, while (128, 128, 128) is not.
    ''' </summary>
    Private Shared ReadOnly Red As Func(Of Color, Boolean) = Function(Pixel) Pixel.R - Pixel.G > 15 AndAlso Pixel.R - Pixel.B > 15
    ''' <summary>
    ''' Counts a pixel as grey when red is below 230 and green and blue are each within 10 of red.
    ''' Example: (128, 130, 125) is grey, while white (255, 255, 255) is not, because its red is not
    ''' below 230.
    ''' </summary>
    Private Shared ReadOnly Grey As Func(Of Color, Boolean) = Function(Pixel) Pixel.R < 230 AndAlso Math.Abs(Pixel.R - Pixel.G) < 10 AndAlso Math.Abs(Pixel.R - Pixel.B) < 10

    Private Shared Function Pixels(Image As Bitmap, Kind As Func(Of Color, Boolean), Optional Area As Rectangle = Nothing) As Integer
        ' An area left at Nothing is the empty Rectangle, so the whole image is scanned.
        If Area.IsEmpty Then Area = New Rectangle(Point.Empty, Image.Size)
        Dim Count As Integer = 0
        ' Right and Bottom are exclusive. Example: an area at (1, 1) of size 3×2 scans x 1 to 3
        ' and y 1 to 2, which is 6 pixels.
        For X As Integer = Area.Left To Area.Right - 1
            For Y As Integer = Area.Top To Area.Bottom - 1
                If Kind(Image.GetPixel(X, Y)) Then Count += 1
            Next
        Next
        Return Count
    End Function

    ''' <summary>
    ''' The pages of the next document the machine's file printer (CUPS-PDF, writing to ~/PDF)
    ''' writes, rendered with ghostscript. The PDF is deleted afterwards.
    ''' </summary>
    Private Shared Function NextPrintedPages(Printed As Action, Work As String) As List(Of Bitmap)
        Dim Folder As String = Path.Combine(System.Environment.GetEnvironmentVariable("HOME"), "PDF")
        ' The PDFs already in the folder are recorded before printing, so only a new file counts
        ' as the printed document.
        Dim Before As String() = If(Directory.Exists(Folder), Directory.GetFiles(Folder), {})
        Printed()
        Dim Pdf As String = Nothing
        ' Polls every 100 ms for up to 600 rounds, about 60 seconds.
        For Wait As Integer = 1 To 600
            Threading.Thread.Sleep(100)
            If Directory.Exists(Folder) Then Pdf = Directory.GetFiles(Folder, "*.pdf").Except(Before).FirstOrDefault
            ' A new PDF is accepted only after more than 10 rounds, about a second, and only once
            ' it holds the "%%EOF" end-of-file marker, so a partly written file is not rendered.
            If Pdf IsNot Nothing AndAlso Wait > 10 AndAlso File.ReadAllText(Pdf).Contains("%%EOF") Then Exit For
        Next
        ' Fails here if no new PDF appeared within the wait.
        Assert.NotNull(Pdf)
        Directory.CreateDirectory(Work)
        ' Ghostscript renders every page to 24-bit colour PNG at 40 dpi, writing page1.png,
        ' page2.png and so on into the work folder.
        Using Ghostscript As Process = Process.Start("gs", "-q -dBATCH -dNOPAUSE -sDEVICE=png16m -r40 -o """ & Path.Combine(Work, "page%d.png") & """ """ & Pdf & """")
            Ghostscript.WaitForExit(60000)
        End Using
        File.Delete(Pdf)
        ' The pages are loaded in file-name order, so the page images follow the printed order.
        Return Directory.GetFiles(Work, "page*.png").OrderBy(Function(Name) Name).Select(Function(Name) New Bitmap(Name)).ToList
    End Function

    <Fact>
    Public Sub PreviewShowsTheSheetAndPrintingWritesEverySheetInColourThenMonochrome()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoSheets(Fixture)

            ' The sheet's own "Print preview": the preview dialog on the screen shows the red rectangle.
            Dim Shown As Integer = -1
            Fixture.DialogHandler = Function(Window As Form)
                                        ' Handles only the first print preview. Once Shown is set,
                                        ' later windows are skipped.
                                        If Not TypeOf Window Is PrintPreviewDialog OrElse Shown >= 0 Then Return False
                                        Dim Screen As String = Path.Combine(Fixture.Folder, "preview.png")
                                        VeltaNoTestSession.Screenshot(Screen)
                                        Using Image As New Bitmap(Screen)
                                            ' The preview control's bounds are turned into screen
                                            ' coordinates so that only red inside the preview is
                                            ' counted on the screenshot.
                                            Shown = Pixels(Image, Red, Window.RectangleToScreen(Window.Controls.OfType(Of PrintPreviewControl).Single.Bounds))
                                        End Using
                                        ' Returns False after measuring, as it does for every
                                        ' other window.
                                        Return False
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "PrintPreview")
            Assert.True(Shown > 0)

            ' "Print document" of the project: the explorer offers every sheet selected, OK prints them.
            Dim Offered As New List(Of String)
            Fixture.DialogHandler = Function(Window As Form)
                                        Dim Explorer As VeltaNoExplorerForm = TryCast(Window, VeltaNoExplorerForm)
                                        If Explorer Is Nothing Then Return False
                                        ' Records the labels of the objects the explorer has
                                        ' selected when it opens, before "ValidateSelection"
                                        ' confirms them.
                                        Offered.AddRange(Explorer.GetSelectedVeltaNoObjects.Select(Function(Picked) Picked.DisplayedLabel))
                                        VeltaNoTestSession.RunRibbonFunction(Explorer, "ValidateSelection")
                                        Return True
                                    End Function
            Fixture.SelectInTree(Project)
            ' Printing runs inside NextPrintedPages, so the new PDF is found by comparing the
            ' folder before and after the print.
            Dim Colour As List(Of Bitmap) = NextPrintedPages(Sub() VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "PrintDocument"), Path.Combine(Fixture.Folder, "Colour"))
            ' Two offered objects, one for each sheet.
            Assert.Equal(2, Offered.Count)
            Assert.Equal(2, Colour.Count)
            ' Every page is wider than it is tall.
            Assert.True(Colour.All(Function(Page) Page.Width > Page.Height))
            ' The first page is the A3 sheet, which has no rectangle, so it has no red. The second
            ' page is the A4 sheet with the red rectangle.
            Assert.Equal(0, Pixels(Colour(0), Red))
            Assert.True(Pixels(Colour(1), Red) > 0)

            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "PrintToMonochrome")
            ' The ribbon function sets the session's monochrome flag, which the second print uses.
            Assert.True(Fixture.Session.PrintToMonochrome)
            Dim Monochrome As List(Of Bitmap) = NextPrintedPages(Sub() VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "PrintDocument"), Path.Combine(Fixture.Folder, "Monochrome"))
            Assert.Equal(2, Monochrome.Count)
            Assert.Equal(0, Pixels(Monochrome(1), Red))
            ' In monochrome the red lines print grey, so the A4 page has more grey pixels than its
            ' colour print.
            Assert.True(Pixels(Monochrome(1), Grey) > Pixels(Colour(1), Grey))
        End Using
    End Sub

    <Fact>
    Public Sub ListBlockPlacedOnASheetListsTheQueryRowsIsResizedSplitAndExplored()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Fixture.SelectInTree(Project)
            Fixture.ExplorerAnswers.Enqueue("A3")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSheet")
            ' Single asserts that the one sheet made here is the project's only sheet.
            Dim Sheet As VeltaNoSheet = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).Single
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            TypeInCell(DescriptionCell(Grid.Rows(0)), "Control room")

            ' "Insert list block": the sheet is picked in the explorer, a click places the block.
            Fixture.ExplorerAnswers.Enqueue(Sheet.DisplayedLabel)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "InsertListBlock")
            ' Picking the sheet brings it onto the display before the placing click.
            Assert.True(Fixture.Display().SourceVeltaNoObject Is Sheet)
            VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 150))
            Dim Block As VeltaNoListBlock = Sheet.Children.List.OfType(Of VeltaNoListBlock).Single
            Assert.Equal("GetAllLocations", Block.Query)
            ' The block's rows must be the project's locations, in order.
            Assert.True(Block.Rows.Select(Function(Row) Row.SourceObject).SequenceEqual(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoLocation)))
            Dim Columns As List(Of VeltaNoListBlockColumn) = Block.Columns.List.Cast(Of VeltaNoListBlockColumn).ToList
            Assert.Contains("Description", Columns.Select(Function(Column) Column.HeaderText))

            ' Selected with a click, its first column is widened by dragging the header's handle.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
            ' The click at (160, 153) falls on the block placed at (150, 150).
            VeltaNoTestSession.Click(Fixture.Display(), New Point(160, 153))
            Dim BlockItem As VeltaNoGraphicalEditorItem = Assert.IsType(Of VeltaNoGraphicalEditorItem)(Fixture.Editor.SelectedVeltaNoUIItems.InnerList.Single)
            Assert.True(BlockItem.SourceVeltaNoObject Is Block)
            ' Scans screen points x 100 to 399 and y 140 to 169, turns each into a scaled sheet
            ' position, and asks the first column whether it lies on its resize handle. First
            ' fails if no point does.
            Dim Handle As Point = Enumerable.Range(100, 300).SelectMany(Function(X) Enumerable.Range(140, 30).Select(Function(Y) New Point(X, Y))).First(Function(P) Columns(0).IsMouseOverResizeHandle(BlockItem.GraphicalContext, Fixture.Display().RootGraphicalEditorItem.GetScaledMousePosition(P, True)))
            Dim Width As Integer = Columns(0).Width
            Dim Display As VeltaNoGraphicalDisplay = Fixture.Display()
            ' Move, press, move 40 pixels right with the button held, then release. Capture is set
            ' only around the dragging move.
            VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Handle.X, Handle.Y, 0))
            VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Handle.X, Handle.Y, 0))
            Display.Capture = True
            VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, Handle.X + 40, Handle.Y, 0))
            Display.Capture = False
            VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Handle.X + 40, Handle.Y, 0))
            ' The drag widens the first column past the width it had before.
            Assert.True(Columns(0).Width > Width)


            ' "Split list block" and a click further down: two linked blocks, one row each.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SplitListBlock")
            ' The click places the split-off part further down the sheet.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 300))
            Dim Parts As List(Of VeltaNoListBlock) = Sheet.Children.List.OfType(Of VeltaNoListBlock).ToList
            Assert.Equal(2, Parts.Count)
            ' The two location rows are shared out one per part.
            Assert.All(Parts, Sub(Part) Assert.Equal(1, Part.Rows.Count))
            ' Both parts belong to one list block group.
            Assert.Equal(2, Block.GetListBlockGroup(Nothing).Count)

            ' "Explore" on the first block, selected with a click: its query runs on the project in a new tab.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
            ' This click lands on the first part, which stayed at the original place.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(160, 153))
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Explore")
            Dim Explored As VeltaNoView = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView
            Assert.True(Explored.RootObject Is Project)
            ' The query runs afresh on the project, so its executed query shows both locations
            ' even though each block part lists one.
            Assert.Equal(2, Explored.TreeView.RootRow.ExecutedQueries.Single(Function(Query) Query.SourceQuery.Query = "GetAllLocations").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PinOutTableOfTheSelectedComponentListsItsPortsOnThePickedSheet()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            ' The component symbol placed from the library makes its component, a port for each of its two connection points.
            Fixture.PickThumbnail(Fixture.LibrarySymbols()(0))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(400, 300))
            Dim Component As VeltaNoWorkObject = Sheet.Children.List.OfType(Of VeltaNoWorkBlock).Single.RepresentedWorkObject
            ' The library's first symbol has two connection points, so its component gets two
            ' ports.
            Assert.Equal(2, Component.ConnectionPorts.Count)
            ' The user names the ports (their "Name" property).
            For Each Port As VeltaNoConnectionPort In Component.ConnectionPorts.List
                ' The + binds tighter than &, so the first port (index 0) is named "A" & 1, which
                ' is "A1", and the second is named "A2".
                Port.Class("Name", True).SetValue(Port, "A" & Component.ConnectionPorts.List.IndexOf(Port) + 1)
            Next

            ' "Insert pin-out table for selected item", the symbol selected with a click (the mouse coming from elsewhere): the sheet is picked in the explorer, a click places the table.
            VeltaNoTestSession.RunRibbonFunction(Editor, "SelectionMode")
            ' A click at (2, 2) first moves the mouse away, so the next click on the symbol comes
            ' from elsewhere.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(2, 2))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(400, 300))
            ' The sheet's label answers the explorer that asks where to put the table.
            Fixture.ExplorerAnswers.Enqueue(Sheet.DisplayedLabel)
            VeltaNoTestSession.RunRibbonFunction(Editor, "InsertPinOutTable")
            Assert.True(Fixture.Display().SourceVeltaNoObject Is Sheet)
            VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 150))
            Dim Table As VeltaNoListBlock = Sheet.Children.List.OfType(Of VeltaNoListBlock).Single
            ' The table is stored at the click, turned into scaled sheet coordinates the same way
            ' the display does.
            Assert.Equal(Fixture.Display().RootGraphicalEditorItem.GetScaledMousePosition(New Point(150, 150), True), Table.StoredPosition)
            Assert.Equal("GetConnectionPorts", Table.Query)
            ' The table's rows are the component's ports, in port order.
            Assert.True(Table.Rows.Select(Function(Row) Row.SourceObject).SequenceEqual(Component.ConnectionPorts.List.Cast(Of VeltaNoObject)))
            ' The table shows the ports' names (a column lists them, row by row).
            Assert.Contains(Table.Columns.List.Cast(Of VeltaNoListBlockColumn), Function(Column) Table.Rows.Select(Function(Row) Column.TextValues(Row)).SequenceEqual({"A1", "A2"}))
        End Using
    End Sub

    <Fact>
    Public Sub PinOutBlockPickedAmongTheUnrepresentedLayoutsIsPlacedOnTheSheetAtTheClick()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            For Count As Integer = 1 To 2
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Component")
            Next
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Components")
            Dim Layouts As New List(Of VeltaNoLayoutBlock)
            ' The list is taken with ToList before the loop adds layout blocks, and only children
            ' of class "Component" are kept.
            For Each Component In Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Where(Function(Child) Child.Class.Name = "Component").ToList
                Fixture.SelectInTree(Component)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Layout block")
                ' Single asserts that each component gets exactly one layout block.
                Layouts.Add(Component.ChildrenLayouts.List.Cast(Of VeltaNoLayoutBlock).Single)
            Next
            ' The user marks the second layout as a pin-out block (its "Pin-out block" property); its component has a port.
            Layouts(1).Class("Pin-out block", True).SetValue(Layouts(1), "TRUE")
            Fixture.SelectInTree(Layouts(1).ParentWorkObject)
            Fixture.ExplorerAnswers.Enqueue("Connection port")
            ' The port is created under the second layout's component.
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Connection port")
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            ' Both layouts are offered ("Unrepresented pin-out blocks"); one that is no pin-out block is not placed.
            For Each Picked As VeltaNoLayoutBlock In Layouts
                ' The same component is selected on every pass, whichever layout is being picked.
                Fixture.SelectInTree(Layouts(1).ParentWorkObject)
                Fixture.ExplorerAnswers.Enqueue(Picked.DisplayedLabel)
                VeltaNoTestSession.RunRibbonFunction(Editor, "InsertInsertPinOutBlock")
                ' Both passes click at (200, 150). Only the pin-out layout gets a representation
                ' there.
                VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 150))
            Next
            ' Assert.Single proves the layout that is no pin-out block was not placed.
            Dim Representation As VeltaNoLayoutRepresentation = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoLayoutRepresentation))
            Assert.Same(Layouts(1), Representation.RepresentationOf)
        End Using
    End Sub

    <Fact>
    Public Sub PinOutAttributeAddedInTheLayoutViewIsTheTextOfTheTemplatePickedForThePickedPort()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            ' The user's environment: the connection port class has two text templates.
            Dim Environment As VeltaNoEnvironment = Fixture.Session.Environment(True)
            For Each TemplateName As String In {"Pin name", "Pin function"}
                ' Each template is built on the environment's "Connection port" class. The user
                ' later picks one of the two by name.
                Dim Template As New VeltaNoTextTemplate(Environment.GetClassByName("Connection port"), TemplateName)
            Next
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Component")
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Components")
            Dim Component As VeltaNoWorkObject = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Single(Function(Child) Child.Class.Name = "Component")
            Fixture.SelectInTree(Component)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Layout block")
            For Each Port As Integer In {1, 2}
                Fixture.SelectInTree(Component)
                ' The queued answer "Connection port" answers the explorer shown when the sub item
                ' is created.
                Fixture.ExplorerAnswers.Enqueue("Connection port")
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Connection port")
            Next
            Dim Layout As VeltaNoLayoutBlock = Component.ChildrenLayouts.List.Cast(Of VeltaNoLayoutBlock).Single
            ' The user names the ports (their "Name" property).
            For Each Port As VeltaNoConnectionPort In Component.ConnectionPorts.List
                ' As with the other ports, the + binds before &, giving "Pin 1" and "Pin 2".
                Port.Class("Name", True).SetValue(Port, "Pin " & Component.ConnectionPorts.List.IndexOf(Port) + 1)
            Next
            ' The second port is picked so the test can show that the chosen port, and not the
            ' first one, is linked.
            Dim SecondPort As VeltaNoConnectionPort = Component.ConnectionPorts.List.Cast(Of VeltaNoConnectionPort).ElementAt(1)
            Fixture.SelectInTree(Project)
            Fixture.SelectInTree(Component)
            ' The layout view is opened on the component selected just before.
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenLayoutView")
            ' The explorer closed without a pick adds nothing.
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddPinOutAttribute")
            Assert.Empty(Layout.Children.List.OfType(Of VeltaNoTextObject))
            ' The answers are queued in the order they are asked: the port first, then the
            ' template.
            Fixture.ExplorerAnswers.Enqueue(SecondPort.DisplayedLabel)
            Fixture.ExplorerAnswers.Enqueue("Pin function")
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddPinOutAttribute")
            Dim Text As VeltaNoTextObject = Assert.Single(Layout.Children.List.OfType(Of VeltaNoTextObject))
            ' The text must have exactly one "IsReferenceOf" link, read in the FROM direction, and
            ' it must lead to the picked port.
            Assert.Same(SecondPort, Assert.Single(Text.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "IsReferenceOf").List))
            ' The text's raw Value is read without evaluation and equals the picked template's
            ' name.
            Assert.Equal("Pin function", Text.Class("Value", True).GetValue(Text, False))
        End Using
    End Sub

    <Fact>
    Public Sub LastShownColumnStaysWhenTheUserTriesToHideIt()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            ' Selecting the first column's header gives "Hide Column" a column to start from.
            ClickIn(Grid.Columns.Values.First.HeaderArea, Grid.ParentTreeView)
            ' Each hidden column hands the selection to the next one shown.
            For Each Column As VeltaNoGridColumn In Grid.Columns.Values.ToList
                VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Hide Column")
            Next
            ' Exactly one column must still be shown after all the attempts.
            Assert.Single(Grid.Columns.Values, Function(Column) Not Column.Hidden)
            ' A message box must have closed, the one shown when hiding the last column was
            ' refused.
            Assert.Contains("MessageBoxForm: VeltaNo", Fixture.ClosedWindows)
            ' "Show hidden columns" toggles the hidden columns back into the grid.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Show hidden columns")
            Assert.True(Grid.ShowHiddenColumns)
        End Using
    End Sub

    <Fact>
    Public Sub ExplorerAskingForAValueKeepsTheSizeItWasLeftAtUnderItsQuery()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            ' The project's query "All Locations" is taken by name. The handler below answers for
            ' the explorer that this query opens.
            Dim Query As VeltaNoExplorerQuery = Project.ExplorerQueries(Nothing)("All Locations")
            ' The user widens the explorer that asks for a value, then closes it.
            Dim LeftAt As Size
            Fixture.DialogHandler = Function(Window As Form)
                                        If TypeOf Window IsNot VeltaNoExplorerForm Then Return False
                                        ' The explorer is enlarged by 40×30. The size actually
                                        ' applied is recorded before the window closes.
                                        Window.Size = Window.Size + New Size(40, 30)
                                        LeftAt = Window.Size
                                        Window.Close()
                                        Return True
                                    End Function
            Fixture.Editor.GetUserInput(Project, Query)
            ' The session must keep, under this query, the size the explorer had when it closed.
            Assert.Equal(LeftAt, Fixture.Session.GetLastExplorerSize(Query))
        End Using
    End Sub

End Class
