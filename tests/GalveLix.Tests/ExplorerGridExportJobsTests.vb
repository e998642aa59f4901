Imports ElviNo
Imports GalveLix
Imports ClosedXML.Excel

''' <summary>
''' Issue 12: explorer queries, grid editing, CSV and Excel exports, list blocks and printing, run
''' from the editor behind the licence check on a project holding two locations.
''' </summary>
Public Class ExplorerGridExportJobsTests

    ''' <summary>
    ''' Opens the editor on a new project holding two locations, made from the ribbon; the Project
    ''' class carries the user's own grid query "Location list".
    ''' </summary>
    Private Shared Function StartOnProjectWithTwoLocations(Fixture As VeltaNoTestSession) As VeltaNoWorkObject
        Fixture.Start()
        Fixture.Session.Environment(True).GetClassByName("Project").AddExplorerQuery("Location list", "GetAllLocations", "Locations of the project", "", True)
        Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
        VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
        Dim Project As VeltaNoWorkObject = Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).Single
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
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|Location list")
        Dim Tab As VeltaNoView = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView
        ClickIn(Tab.TreeView.RootRow.RowHeader.ExpandIconArea, Tab.TreeView)
        Dim Grid As VeltaNoGridRowExecutedQuery = Tab.TreeView.RootRow.ExecutedQueries.Single
        ClickOn(Grid.Rows(0).RowHeader, Tab.TreeView)
        Return Grid
    End Function

    ''' <summary>A left click in the middle of a grid item (or area), raised on the tree view as WinForms raises it.</summary>
    Private Shared Sub ClickOn(Item As IVeltaNoTreeViewItem, TreeView As VeltaNoTreeView)
        ClickIn(New Rectangle(Item.Left, Item.Top, Item.Width, Item.Height), TreeView)
    End Sub

    Private Shared Sub ClickIn(Area As Rectangle, TreeView As VeltaNoTreeView)
        Dim Middle As New Point(Area.Left + Area.Width \ 2, Area.Top + Area.Height \ 2 - TreeView.VerticalOffSet)
        VeltaNoTestSession.Raise(TreeView, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        Application.DoEvents()
    End Sub

    ''' <summary>A double click on a grid item selects it (the first click opens a text cell's editor).</summary>
    Private Shared Sub DoubleClickOn(Item As IVeltaNoTreeViewItem, TreeView As VeltaNoTreeView)
        ClickOn(Item, TreeView)
        VeltaNoTestSession.Raise(TreeView, "OnDoubleClick", EventArgs.Empty)
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks a cell, types a value in the text value editor it opens and presses Enter.</summary>
    Private Shared Sub TypeInCell(Cell As VeltaNoGridCell, Text As String)
        ClickOn(Cell, Cell.ParentTreeView)
        Dim TextEditor As VeltaNoTextValueEditor = Cell.ParentTreeView.TextValueEditor
        Assert.True(TextEditor.Visible)
        TextEditor.TextBox.Text = Text
        VeltaNoTestSession.Raise(TextEditor.TextBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Application.DoEvents()
    End Sub

    Private Shared Function ValueOf(Source As VeltaNoObject, Query As String) As String
        Return Source.ExecuteQuery(Query, VeltaNoQueryResult.GetBlankQueryResult).DisplayedString
    End Function

    Private Shared Function DescriptionCell(Row As VeltaNoGridRow) As VeltaNoGridCell
        Return Row.GetCellFromValueHolderName("Description")
    End Function

    <Fact>
    Public Sub NativeQueryTogglesAndCustomGridQueryOpensInANewTab()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim MainView As VeltaNoView = Fixture.Editor.MainEditorContainer.MainView
            Dim ProjectRow As VeltaNoGridRow = MainView.TreeView.RootRow.ExecutedQueries.Single.Rows.Single

            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|All Locations")
            Dim Native As VeltaNoGridRowExecutedQuery = ProjectRow.ExecutedQueries.Single
            Assert.Equal("All Locations", Native.SourceQuery.Name)
            Assert.Equal(2, Native.Rows.Count)
            Assert.All(Native.Rows, Sub(Row) Assert.IsType(Of VeltaNoLocation)(Row.SourceVeltaNoObject))
            ' A second click on the lit item takes the query's rows away again.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|All Locations")
            Assert.Empty(ProjectRow.ExecutedQueries)

            Dim Custom As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            Assert.NotSame(MainView, Fixture.Editor.MainEditorContainer.ViewTray.ActiveView)
            Assert.Same(Project, Custom.ParentRow.SourceVeltaNoObject)
            Assert.Equal(VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow, Custom.RowDisplayType)
            Assert.Equal(Project.ChildrenWorkObjects.List.Cast(Of VeltaNoObject), Custom.Rows.Select(Function(Row) Row.SourceVeltaNoObject))
        End Using
    End Sub

    <Fact>
    Public Sub ValuesTypedCopiedPastedAndDeletedInTheGridReachTheLocations()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            Dim First As VeltaNoGridRow = Grid.Rows(0), Second As VeltaNoGridRow = Grid.Rows(1)

            TypeInCell(DescriptionCell(First), "Control room")
            Assert.Equal("Control room", ValueOf(First.SourceVeltaNoObject, "Description"))

            DoubleClickOn(DescriptionCell(First), Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Copy")
            DoubleClickOn(DescriptionCell(Second), Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Paste")
            Assert.Equal("Control room", ValueOf(Second.SourceVeltaNoObject, "Description"))

            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Delete")
            Assert.Equal("", ValueOf(Second.SourceVeltaNoObject, "Description"))
            Assert.Equal("Control room", ValueOf(First.SourceVeltaNoObject, "Description"))
        End Using
    End Sub

    <Fact>
    Public Sub CsvExportHoldsTheRowsAndTheColumnsLeftShown()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            TypeInCell(DescriptionCell(Grid.Rows(0)), "Control room")
            TypeInCell(DescriptionCell(Grid.Rows(1)), "Pump house")
            ClickIn(Grid.Columns("Stored order number").HeaderArea, Grid.ParentTreeView)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Hide Column")

            Dim CsvFile As String = Path.Combine(Fixture.Folder, "Locations.csv")
            Fixture.FileAnswers.Enqueue(CsvFile)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateCSVExport")

            Dim Shown As List(Of String) = Grid.Columns.Values.Where(Function(Column) Not Column.Hidden).OrderBy(Function(Column) Column.Index).Select(Function(Column) Column.Name).ToList
            Assert.DoesNotContain("Stored order number", Shown)
            Dim Lines As String() = File.ReadAllLines(CsvFile)
            Assert.Equal(3, Lines.Length)
            Assert.Equal(String.Join(",", Shown.Select(Function(Name) """" & Name & """")), Lines(0))
            Dim DescriptionField As Integer = Shown.IndexOf("Description")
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
                Book.AddWorksheet("Report").Cell("A1").Value = "Location report"
                Book.SaveAs(Template)
            End Using
            Dim Settings As VeltaNoExcelExport = CType(Grid.SourceQuery.CreateExportFormat(VeltaNoExplorerQuery.ExportTypes.Excel), VeltaNoExcelExport)
            Settings.TemplateFile = Template
            Settings.StartCell = "B4"
            Dim Summary As VeltaNoExcelCellValue = Settings.CreateCellValue()
            Summary.CellAddress = "A2"
            Summary.CellValue = "GetAllLocations.Description"

            Assert.True(VeltaNoExcelApplication.IsExcelInstalled)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateExcelExport")
            Dim Written As String = CType(VeltaNoExcelApplication.ExcelApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.FullName
            Try
                Using Book As New XLWorkbook(Written)
                    Dim Sheet As IXLWorksheet = Book.Worksheet("Report")
                    Assert.Equal("Location report", Sheet.Cell("A1").GetString)
                    Assert.Equal(ValueOf(Project, "GetAllLocations.Description"), Sheet.Cell("A2").GetString)
                    Dim DescriptionColumn As Integer = 2 + Grid.Columns("Description").Index
                    Assert.Equal("Description", Sheet.Cell(4, DescriptionColumn).GetString)
                    Assert.Equal("Control room", Sheet.Cell(5, DescriptionColumn).GetString)
                    Assert.Equal("Pump house", Sheet.Cell(6, DescriptionColumn).GetString)
                    Assert.True(Sheet.Cell(7, DescriptionColumn).IsEmpty)
                End Using
            Finally
                File.Delete(Written)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LastShownColumnStaysWhenTheUserTriesToHideIt()
        Using Fixture As New VeltaNoTestSession
            Dim Project As VeltaNoWorkObject = StartOnProjectWithTwoLocations(Fixture)
            Dim Grid As VeltaNoGridRowExecutedQuery = OpenLocationList(Fixture, Project)
            ClickIn(Grid.Columns.Values.First.HeaderArea, Grid.ParentTreeView)
            ' Each hidden column hands the selection to the next one shown.
            For Each Column As VeltaNoGridColumn In Grid.Columns.Values.ToList
                VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Hide Column")
            Next
            Assert.Single(Grid.Columns.Values, Function(Column) Not Column.Hidden)
            Assert.Contains("MessageBoxForm: VeltaNo", Fixture.ClosedWindows)
        End Using
    End Sub

End Class
