' Tests that drive the running editor the way a user would: ribbon functions run by name, mouse
' events raised on displays, trees and panels, and answers for prompts, explorers, file dialogs
' and message boxes queued on the fixture before the command that asks for them. Each test starts
' the session, opens the editor, creates what it needs (classes, a project, a sheet, library
' folders) and then checks the model objects and files left behind. Shared private helpers chain
' together: DrawBlock relies on Drag for its selection window, and ClickLibraryHeader must come
' before library commands so that the library is the picked item. A DialogHandler set before a
' command is cleared after it, so that later dialogs are not answered by it.
Imports ElviNo

''' <summary>
''' Library, symbol authoring, classes and catalogue, environment commands, options and
''' stored configurations, revisions; run from the editor behind the licence check as a user runs them.
''' </summary>
Public Class LibraryAndCatalogueJobsTests

    ''' <summary>Clicks a button of the program's message box where it is drawn.</summary>
    Private Shared Function ClickMessageButton(Box As Form, PromptID As String) As Boolean
        ' Any other form, or a box not yet visible, gets False, so the fixture's DialogHandler
        ' knows this helper did not act on it.
        If TypeOf Box IsNot GalveLix.VeltaNoMessageBox OrElse Not Box.Visible Then Return False
        ' ButtonsTray is a non-public instance property read by reflection. If it were renamed,
        ' GetProperty would return Nothing and the GetValue call would throw.
        Dim Tray As GalveLix.VeltaNoButtonsTray = Box.GetType.GetProperty("ButtonsTray", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Box)
        ' The first button whose PromptID matches is taken, for example "Yes". If no button
        ' matches, False is returned and the box is left open for other handling.
        Dim Button As GalveLix.VeltaNoButton = Tray.Buttons.FirstOrDefault(Function(Shown) Shown.PromptID = PromptID)
        If Button Is Nothing Then Return False
        ' The click goes to the centre of the button's drawn area, using integer division. For
        ' example, an area at X=10 with Width=81 is clicked at X=10+40=50.
        VeltaNoTestSession.Click(Box, New Point(Button.DisplayedArea.X + Button.DisplayedArea.Width \ 2, Button.DisplayedArea.Y + Button.DisplayedArea.Height \ 2))
        Return True
    End Function

    ''' <summary>Types a value into a property cell of an object's row in the editor's tree.</summary>
    Private Shared Sub EditCell(Editor As GalveLix.VeltaNoEditorForm, Source As VeltaNoObject, PropertyName As String, Value As String)
        ' The row is found by walking down from the main tree's root row to the row that shows
        ' Source.
        Dim Row As GalveLix.VeltaNoGridRow = VeltaNoTestSession.FindRow(Editor.MainEditorContainer.MainView.TreeView.RootRow, Source)
        ' The row's fields are expanded before its property cell is looked up by value holder
        ' name.
        Row.FieldsExpanded = True
        Row.GetCellFromValueHolderName(PropertyName).ShowTextValueEditor()
        ' The text editor opened by ShowTextValueEditor is read from the tree view, not from the
        ' cell, and its text box receives the value.
        Dim ValueEditor As GalveLix.VeltaNoTextValueEditor = Editor.MainEditorContainer.MainView.TreeView.TextValueEditor
        ValueEditor.TextBox.Text = Value
        ' Leaving the editor commits the value.
        ValueEditor.Hide()
        ' DoEvents lets the messages queued by hiding the editor run before the caller asserts on
        ' the committed value.
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks an option's check box in the editor's options view.</summary>
    Private Shared Sub ClickOptionCheckBox(Editor As GalveLix.VeltaNoEditorForm, TheOption As VeltaNoOption)
        ' The check box is looked for in the options view's tree, not the main tree. The option's
        ' row must therefore already be shown there.
        Dim Tree As GalveLix.VeltaNoTreeView = Editor.MainEditorContainer.OptionsView.TreeView
        Dim Header As GalveLix.VeltaNoGridRowHeader = VeltaNoTestSession.FindRow(Tree.RootRow, TheOption).RowHeader
        ' CheckBoxIconArea is a non-public instance property of the row header, read by
        ' reflection. Its rectangle is in the tree's coordinates.
        Dim Area As Rectangle = GetType(GalveLix.VeltaNoGridRowHeader).GetProperty("CheckBoxIconArea", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Header)
        ' The centre of the check box is clicked, so each call toggles that option's state once.
        VeltaNoTestSession.Click(Tree, New Point(Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2))
    End Sub

    Private Shared Sub CreateClass(Fixture As VeltaNoTestSession, Name As String)
        ' The name is queued as the answer to the prompt that CreateComponentClass shows. The test
        ' comments show that when no answer is left, the repeated question is cancelled.
        Fixture.Answers.Enqueue(Name)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateComponentClass")
    End Sub

    Private Shared Function MakeWorkbook(Fixture As VeltaNoTestSession, ParamArray Rows As String()()) As String
        ' Each call makes a new file in the fixture folder with a "N" formatted Guid (32 hex
        ' digits, no hyphens). Two workbooks made in one test therefore never share a path.
        Dim FilePath As String = Path.Combine(Fixture.Folder, "Parts" & Guid.NewGuid.ToString("N") & ".xlsx")
        Using Book As New ClosedXML.Excel.XLWorkbook
            ' The workbook has a single sheet named "Parts".
            Dim Sheet = Book.Worksheets.Add("Parts")
            For RowIndex As Integer = 0 To Rows.Length - 1
                For ColumnIndex As Integer = 0 To Rows(RowIndex).Length - 1
                    ' ClosedXML cells are 1-based, so Rows(0)(0) lands in A1. The first array
                    ' passed is the header row, for example {"Class", "ID", "Description"}, and
                    ' each later array is one part.
                    Sheet.Cell(RowIndex + 1, ColumnIndex + 1).Value = Rows(RowIndex)(ColumnIndex)
                Next
            Next
            ' The workbook is saved before the Using block disposes it, so the file is complete
            ' when its path is returned and queued for the import.
            Book.SaveAs(FilePath)
        End Using
        Return FilePath
    End Function

    Private Shared Sub ImportFromExcel(Fixture As VeltaNoTestSession, FilePath As String)
        ' The session is selected first, because the Environments query is run from it.
        Fixture.SelectInTree(Fixture.Session)
        ' The query item toggles: it shows the environments only when they are not shown yet.
        If Fixture.Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Environments").Status = VeltaNoRibbonItem.Statuses.Inactive Then
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|Environments")
        End If
        ' The environment has to be the selected item for ImportCatalogueFromExcel to run on it.
        Fixture.SelectInTree(Fixture.Session.Environment(True))
        ' The path is queued as the answer to the file dialog that the import opens.
        Fixture.FileAnswers.Enqueue(FilePath)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ImportCatalogueFromExcel")
    End Sub

    <Fact>
    Public Sub CataloguePartsAreImportedFromAnExcelWorkbook()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Fixture.OpenEditor()
            ' Motor and Relay must exist before the import, because each workbook row names its
            ' class in the "Class" column.
            CreateClass(Fixture, "Motor")
            CreateClass(Fixture, "Relay")
            Dim Environment As VeltaNoEnvironment = Session.Environment(True)

            ' A class the environment does not know: nothing is imported.
            ImportFromExcel(Fixture, MakeWorkbook(Fixture, {"Class", "ID", "Description"}, {"Motor", "M-1", "x"}, {"Valve", "V-1", "y"}))
            ' The Motor row itself is valid, but its file M-1 is still not written, so the Valve
            ' row stops the import of the whole workbook.
            Assert.False(File.Exists(Path.Combine(Environment.GetClassByName("Motor").Catalogue.Path, "M-1.VeltaNoFile")))

            ' Every row names a known class, so each part becomes a file in its class's catalogue
            ' folder, named by its ID, for example M-100.VeltaNoFile.
            ImportFromExcel(Fixture, MakeWorkbook(Fixture, {"Class", "ID", "Description"}, {"Motor", "M-100", "Small motor"}, {"Relay", "R-24", "24 V relay"}))
            Assert.True(File.Exists(Path.Combine(Environment.GetClassByName("Motor").Catalogue.Path, "M-100.VeltaNoFile")))
            ' Assert.Single fails if Relay's catalogue holds anything other than the one imported
            ' part. RefreshObject gives the part object whose label is checked.
            Dim Relay As VeltaNoWorkObject = Assert.Single(Environment.GetClassByName("Relay").GetCatalogueContent()).RefreshObject
            Assert.Equal("R-24", Relay.DisplayedLabel)
            ' At least one message box was shown and closed during the imports.
            Assert.Contains(Fixture.ClosedWindows, Function(Closed) Closed.StartsWith("VeltaNoMessageBox"))
        End Using
    End Sub

    <Fact>
    Public Sub ClassIsCreatedGivenAPropertyMergedAndItsPartOpened()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            CreateClass(Fixture, "Motor")
            CreateClass(Fixture, "Relay")
            ' The same name again is refused with a message; the question comes back and is cancelled.
            CreateClass(Fixture, "Motor")
            Dim Environment As VeltaNoEnvironment = Session.Environment(True)
            ' Only one class named Motor exists after the second, refused, CreateClass.
            Assert.Equal(1, Environment.ClassList.Keys.Where(Function(Name) Name = "Motor").Count())

            ' The explorer that OpenClass shows is answered with "Motor". The opened class is the
            ' one that CreatePropertyDefinition adds "Power" to.
            Fixture.ExplorerAnswers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            Fixture.Answers.Enqueue("Power")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreatePropertyDefinition")
            Dim Motor As VeltaNoClass = Environment.GetClassByName("Motor")
            Assert.NotNull(Motor.GetPropertyDefinitionByName("Power", False))
            ' A property only the class merged below has.
            Fixture.ExplorerAnswers.Enqueue("Relay")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            Fixture.Answers.Enqueue("Coil")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreatePropertyDefinition")

            ' Each row leaves the other class's property column empty. Motor's row fills only
            ' Power and Relay's row fills only Coil.
            ImportFromExcel(Fixture, MakeWorkbook(Fixture, {"Class", "ID", "Power", "Coil"}, {"Motor", "M-100", "5 kW", ""}, {"Relay", "R-24", "", "24 V"}))
            ' The two explorer answers are used in order: first the class, then the part inside
            ' its catalogue.
            Fixture.ExplorerAnswers.Enqueue("Motor")
            Fixture.ExplorerAnswers.Enqueue("M-100")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenCataloguePart")
            Dim Part As VeltaNoWorkObject = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject
            Assert.Equal("M-100", Part.DisplayedLabel)
            ' The imported "5 kW" is read back through Motor's Power definition from the part that
            ' was opened.
            Assert.Equal("5 kW", Motor.GetPropertyDefinitionByName("Power", False).GetValue(Part, True))

            ' Motor's catalogue, listed above, offers the merged part at once.
            Fixture.ExplorerAnswers.Enqueue("Motor")
            ' Motor is opened as the class that remains. The Relay answer queued next picks the
            ' class that MergeClasses folds into it.
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            Fixture.ExplorerAnswers.Enqueue("Relay")
            ' The merge asks for confirmation, which this handler answers with Yes. The handler is
            ' cleared right after, so later boxes are not answered Yes as well.
            Fixture.DialogHandler = Function(Box) ClickMessageButton(Box, "Yes")
            VeltaNoTestSession.RunRibbonFunction(Editor, "MergeClasses")
            Fixture.DialogHandler = Nothing
            ' After the merge, Relay no longer exists as a class of the environment.
            Assert.Null(Environment.GetClassByName("Relay"))
            Fixture.ExplorerAnswers.Enqueue("Motor")
            Fixture.ExplorerAnswers.Enqueue("R-24")
            ' R-24 is now found by opening Motor's catalogue, even though it was imported as a
            ' Relay part.
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenCataloguePart")
            Dim Merged As VeltaNoWorkObject = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject
            Assert.Equal("R-24", Merged.DisplayedLabel)
            ' The Coil definition created on Relay now exists on Motor and still holds the
            ' imported "24 V".
            Assert.Equal("24 V", Motor.GetPropertyDefinitionByName("Coil", False).GetValue(Merged, True))
        End Using
    End Sub

    <Fact>
    Public Sub EnvironmentCommandsCreateNamedFormatsListsAndRules()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Environment As VeltaNoEnvironment = Session.Environment(True)
            Fixture.SelectInTree(Session)
            ' On this freshly started session the environments are not yet shown, so the query is
            ' run once without the toggle check that ImportFromExcel makes.
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Environments")
            Fixture.SelectInTree(Environment)
            Fixture.Answers.Enqueue("Tag format")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateNumberingFormat")
            ' A name already used: a message, then the question again (cancelled).
            Fixture.Answers.Enqueue("Tag format")
            ' The second "Tag format" answer is refused. The question that comes back finds no
            ' queued answer.
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateNumberingFormat")
            Fixture.Answers.Enqueue("Voltages")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateListOfValues")
            Fixture.Answers.Enqueue("FedBy")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateCardinalityRule")

            ' After the refused duplicate, exactly one format key equals "Tag format".
            Assert.Equal(1, Environment.NumberingFormats.Keys.Where(Function(Name) Name = "Tag format").Count())
            Assert.Contains("Voltages", Environment.ListOfValues.Keys)
            Assert.Contains("FedBy", Environment.CardinalityRules.Keys)
            ' The refusal, then the question asked again (left unanswered).
            Assert.Contains("VeltaNoMessageBox: VeltaNo Electrical", Fixture.ClosedWindows)
            Assert.Contains("frmUserInput: VeltaNo Electrical", Fixture.ClosedWindows)
        End Using
    End Sub

    <Fact>
    Public Sub OptionsAreActivatedAndAStoredConfigurationLoadsAgain()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Tools As VeltaNoConfigurationTools = Project.ChildConfigurationTools
            ' Two CreateOption runs on the project give the baseline option two sub-options.
            For Count As Integer = 1 To 2
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateOption")
            Next
            ' Options(0) and Options(1) follow the order of the SubOptions list, and the IsActive
            ' checks below rely on that order.
            Dim Options As List(Of VeltaNoOption) = Tools.BaseLineOption.SubOptions.List.Cast(Of VeltaNoOption).ToList
            Assert.Equal(2, Options.Count)

            ' One click on the first check box activates the first option only, which gives {True,
            ' False}.
            ClickOptionCheckBox(Editor, Options(0))
            Assert.Equal({True, False}, Options.Select(Function(Shown) Shown.IsActive))
            Fixture.SelectInTree(Project)
            ' StoreConfiguration shows an explorer. This handler confirms it by running the
            ' explorer's own ValidateSelection ribbon function, and returns False for every other
            ' dialog.
            Fixture.DialogHandler = Function(Dialog)
                                        If TypeOf Dialog IsNot GalveLix.VeltaNoExplorerForm Then Return False
                                        VeltaNoTestSession.RunRibbonFunction(CType(Dialog, GalveLix.VeltaNoForm), "ValidateSelection")
                                        Return True
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "StoreConfiguration")
            Fixture.DialogHandler = Nothing
            ' Exactly one stored configuration now sits among the configuration tools' children.
            Dim Stored As VeltaNoStoredConfiguration = Assert.Single(Tools.Children.List.OfType(Of VeltaNoStoredConfiguration))

            ' These two clicks turn the first option off and the second on, so the live state
            ' differs from the one that was stored.
            ClickOptionCheckBox(Editor, Options(0))
            ClickOptionCheckBox(Editor, Options(1))
            Assert.Equal({False, True}, Options.Select(Function(Shown) Shown.IsActive))

            Fixture.SelectInTree(Project)
            ' The Stored configurations query must show the stored configuration before it can be
            ' selected in the tree.
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Stored configurations")
            Fixture.SelectInTree(Stored)
            VeltaNoTestSession.RunRibbonFunction(Editor, "LoadConfiguration")
            ' Loading brings back the stored state {True, False}, replacing the {False, True} set
            ' just before.
            Assert.Equal({True, False}, Options.Select(Function(Shown) Shown.IsActive))

            ' Scrolled down by 8 px, the options tree draws its root row, close button included, 8 px higher.
            Dim OptionsTree As GalveLix.VeltaNoTreeView = Editor.MainEditorContainer.OptionsView.TreeView
            Dim Drawn As New List(Of Bitmap)
            ' The root row header is drawn twice into 60 px tall bitmaps, first unscrolled and
            ' then with an 8 px vertical offset.
            For Each OffSet As Integer In {0, 8}
                OptionsTree.VerticalOffSet = OffSet
                Drawn.Add(New Bitmap(OptionsTree.Width, 60))
                Using Surface As Graphics = Graphics.FromImage(Drawn.Last)
                    OptionsTree.RootRow.RowHeader.Draw(Surface)
                End Using
            Next
            ' The offset is put back to 0 so that the tree is left unscrolled.
            OptionsTree.VerticalOffSet = 0
            ' Rows 8 to 59 of the unscrolled image must equal rows 0 to 51 of the scrolled one,
            ' pixel by pixel. For example, pixel (5, 8) at offset 0 must match pixel (5, 0) at
            ' offset 8.
            Assert.True(Enumerable.Range(0, Drawn(0).Width).All(Function(X) Enumerable.Range(8, 52).All(Function(Y) Drawn(0).GetPixel(X, Y) = Drawn(1).GetPixel(X, Y - 8))))
        End Using
    End Sub

    <Fact>
    Public Sub RevisionIsClosedAnotherAddedAndResetKeepsTheCurrent()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            ' The Revisions query puts the revision rows in the tree, and EditCell needs those
            ' rows to type into.
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Revisions")
            Dim First As VeltaNoRevision = Project.ChildConfigurationTools.CurrentRevision
            ' The approver and description are filled in before the status.
            ' RevisionWithoutApproverIsNotClosed shows that closing without them is refused.
            EditCell(Editor, First, "Approved by", "J. Smith")
            EditCell(Editor, First, "Description", "First issue")
            EditCell(Editor, First, "Status", "Closed")
            Assert.Equal(VeltaNoRevision.RevisionStatus.Closed, First.Status)
            ' The closing date, as the Date cell shows it.
            Assert.Equal(Date.Today.ToString("d"), VeltaNoTestSession.FindRow(Editor.MainEditorContainer.MainView.TreeView.RootRow, First).GetCellFromValueHolderName("Date").Value)

            ' The selection moves to the session and back to the project before CreateRevision is
            ' run.
            Fixture.SelectInTree(Session)
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateRevision")
            Dim Tools As VeltaNoConfigurationTools = Project.ChildConfigurationTools
            Assert.Equal(2, Tools.AllRevisions.Count)
            Dim Second As VeltaNoRevision = Tools.CurrentRevision
            Assert.NotSame(First, Second)
            Assert.Equal(VeltaNoRevision.RevisionStatus.Open, Second.Status)
            ' Revision numbers are strings, counted from "1" in the order of creation.
            Assert.Equal({"1", "2"}, {First.Number, Second.Number})

            Fixture.SelectInTree(Project)
            ' ResetRevisions asks for confirmation, which the handler answers with Yes.
            Fixture.DialogHandler = Function(Box) ClickMessageButton(Box, "Yes")
            VeltaNoTestSession.RunRibbonFunction(Editor, "ResetRevisions")
            Fixture.DialogHandler = Nothing
            ' Only the current revision, Second, remains. The closed First is dropped.
            Assert.Same(Second, Assert.Single(Tools.AllRevisions.List))
            ' The kept revision is renamed the first.
            Assert.Equal("1", Second.Number)
        End Using
    End Sub

    <Fact>
    Public Sub RevisionWithoutApproverIsNotClosed()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Revisions")
            Dim First As VeltaNoRevision = Project.ChildConfigurationTools.CurrentRevision
            ' The list of closed windows is cleared, so the assertion below counts only windows
            ' from this edit.
            Fixture.ClosedWindows.Clear()
            EditCell(Editor, First, "Status", "Closed")
            ' The status is still Open, read through CurrentRevision, so the refused edit did not
            ' replace the current revision either.
            Assert.Equal(VeltaNoRevision.RevisionStatus.Open, Project.ChildConfigurationTools.CurrentRevision.Status)
            Assert.Contains(Fixture.ClosedWindows, Function(Closed) Closed.StartsWith("VeltaNoMessageBox"))
            ' Typed in the same row after the refusal, the approver and description let it close.
            EditCell(Editor, First, "Approved by", "J. Smith")
            EditCell(Editor, First, "Description", "First issue")
            EditCell(Editor, First, "Status", "Closed")
            Assert.Equal(VeltaNoRevision.RevisionStatus.Closed, First.Status)
        End Using
    End Sub

    ''' <summary>A click on the library's header in the editor's library panel.</summary>
    Private Shared Sub ClickLibraryHeader(Editor As GalveLix.VeltaNoEditorForm)
        ' The panel is the editor's library panel, whose header is clicked.
        Dim Panel As GalveLix.VeltaNoLibraryEditor = Editor.MainEditorContainer.LibraryEditor
        ' The move and release both happen at (40, 8), near the top of the panel. No OnMouseDown
        ' is raised for this click.
        VeltaNoTestSession.Raise(Panel, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 40, 8, 0))
        VeltaNoTestSession.Raise(Panel, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 40, 8, 0))
        ' The ribbon is set up again after the click, before any library command is run by name.
        Editor.SetRibbon()
        ' DoEvents lets the messages posted by the click run before the caller continues.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub LibraryGetsFoldersAndAnotherLibraryOpensAsTheDefault()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Panel As GalveLix.VeltaNoLibraryEditor = Editor.MainEditorContainer.LibraryEditor
            ' The library shown first is the default one, named "Symbol library".
            Dim Symbols As VeltaNoLibrary = Panel.CurrentLibrary
            Assert.Equal("Symbol library", Symbols.Name)

            ClickLibraryHeader(Editor)
            ' An empty name makes no folder.
            For Each Name As String In {"Motors", "", "Relays"}
                Fixture.Answers.Enqueue(Name)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLibraryFolder")
            Next
            ' The names are sorted before comparing. "Symbols" is a folder the library already
            ' had, and the empty answer added nothing, so three names remain.
            Assert.Equal({"Motors", "Relays", "Symbols"}, Symbols.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).Select(Function(Folder) Folder.Name).OrderBy(Function(Name) Name))

            ' The top folder's header dragged below the last folder moves it to the end.
            Panel.Refresh()
            ' The drag happens on the tray that holds the folders. The folders' Left, Top and
            ' Bottom are in the tray's coordinates.
            Dim Tray As PictureBox = Fixture.LibraryFolderTray()
            Dim Folders As List(Of VeltaNoLibraryFolder) = Symbols.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).ToList
            ' The press is 20 px in from the first folder's left edge and 5 px below its top. The
            ' release is 3 px below the last folder's bottom.
            Drag(Tray, New Point(Folders.First.Left + 20, Folders.First.Top + 5), New Point(Folders.Last.Left + 20, Folders.Last.Bottom + 3))
            ' The folder that was first is now last in the library's folder list.
            Assert.Equal(Folders.First.Name, Symbols.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).Last.Name)

            ' A symbol in a folder; its thumbnail, clicked, is made large.
            Dim Motors As VeltaNoLibraryFolder = Symbols.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).Single(Function(Folder) Folder.Name = "Motors")
            ' The symbol is constructed with Motors as its parent, so it appears in that folder
            ' without any ribbon command.
            Dim Symbol As New VeltaNoWorkBlock(Motors, Nothing, Nothing, "Work block", WorkFieldClassName:="Component")
            ' A horizontal line segment 3000 units long gives the symbol some drawn content.
            Dim Line As New VeltaNoLineSegmentObject(Symbol, New Point(0, 0), New Point(3000, 0))
            Motors.Expanded = True
            Panel.SetThumbnailViewer(Nothing)
            Application.DoEvents()
            ' Picking the thumbnail makes it the selection that MakeLargeThumbnail acts on.
            Fixture.PickThumbnail(Symbol)
            VeltaNoTestSession.RunRibbonFunction(Editor, "MakeLargeThumbnail")
            ' The single thumbnail of the folder is now listed as Large.
            Assert.Equal(VeltaNoLibraryFolder.ThumbnailSizes.Large, Motors.GetThumbnailSize(Assert.Single(Motors.GetAllThumbnails.List.Cast(Of VeltaNoGraphicalObject))))
            ' Alone in the folder, the large thumbnail starts at the top: the viewer is as tall as it.
            Assert.Equal(Panel.ThumbnailViewers(Motors).GetThumnailArea(Motors.LargeThumbnails.List(0)).Height, Panel.ThumbnailViewers(Motors).Height)
            ' Two small symbols more. A move with the right button held past the last, then
            ' released: the next click on the other only selects it and moves nothing.
            Dim Small As New List(Of VeltaNoGraphicalObject)
            ' Two more blocks are built the same way. The assertion below finds them in
            ' SmallThumbnails, in the order they were made.
            For Each Index As Integer In {1, 2}
                Dim Block As New VeltaNoWorkBlock(Motors, Nothing, Nothing, "Work block", WorkFieldClassName:="Component")
                Dim BlockLine As New VeltaNoLineSegmentObject(Block, New Point(0, 0), New Point(3000, 0))
                Small.Add(Block)
            Next
            Panel.SetThumbnailViewer(Nothing)
            Application.DoEvents()
            Dim Viewer As GalveLix.VeltaNoThumbnailViewer = Panel.ThumbnailViewers(Motors)
            Dim Area As Rectangle = Viewer.GetThumnailArea(Small(1))
            ' The pointer first hovers over the centre of Small(1) with no button held.
            VeltaNoTestSession.Raise(Viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2, 0))
            ' Capture is set around the move, as WinForms does while a button is held. The
            ' right-button move ends 5 px past Small(1)'s right edge.
            Viewer.Capture = True
            VeltaNoTestSession.Raise(Viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.Right, 0, Area.Right + 5, Area.Y + Area.Height \ 2, 0))
            Viewer.Capture = False
            ' The right button is released at the same point outside the thumbnail.
            VeltaNoTestSession.Raise(Viewer, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, Area.Right + 5, Area.Y + Area.Height \ 2, 0))
            Area = Viewer.GetThumnailArea(Small(0))
            ' A left click on the centre of Small(0). The thumbnail order must not change because
            ' of it.
            VeltaNoTestSession.Click(Viewer, New Point(Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2))
            ' Small thumbnails are still in creation order, Small(0) then Small(1).
            Assert.Equal(Small, Motors.SmallThumbnails.List.Cast(Of VeltaNoGraphicalObject))
            ' A viewer a pixel short of two small cells holds one per row: the second starts the next row.
            Viewer.Width = 2 * Area.Width - 1
            ' Small(1) is laid out at the left edge, just below Small(0)'s cell.
            Assert.Equal(New Point(0, Area.Bottom), Viewer.GetThumnailArea(Small(1)).Location)
            ' SetDimensions is called after the width was set by hand.
            Viewer.SetDimensions()

            ClickLibraryHeader(Editor)
            ' The explorer that OpenLibrary shows is answered with the name of the other library.
            Fixture.ExplorerAnswers.Enqueue("IEC Symbol library")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenLibrary")
            Assert.Equal("IEC Symbol library", Panel.CurrentLibrary.Name)
            ' The library opened is the environment's default from now on.
            Assert.Equal("IEC Symbol library", Session.CurrentLibrary.Name)
            Assert.Equal("IEC Symbol library", Session.Environment(True).GetDefaultLibrary().Name)
        End Using
    End Sub

    '''<summary>Press, drag (the display captures the mouse as WinForms does) and release.</summary>
    Private Shared Sub Drag(Display As Control, P0 As Point, P1 As Point)
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, P0.X, P0.Y, 0))
        VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, P0.X, P0.Y, 0))
        Display.Capture = True
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, P1.X, P1.Y, 0))
        Display.Capture = False
        VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, P1.X, P1.Y, 0))
        Application.DoEvents()
    End Sub

    '''<summary>Two rectangles drawn on a new sheet, selected by a window and grouped into a block.</summary>
    Private Shared Function DrawBlock(Fixture As VeltaNoTestSession, Sheet As VeltaNoSheet, Optional Command As String = "CreateGraphicalBlock") As VeltaNoWorkBlock
        Dim Editor = Fixture.Editor
        ' In rectangle mode, each pair of clicks gives opposite corners. This makes
        ' (100,100)-(160,140) and (250,100)-(300,160).
        VeltaNoTestSession.RunRibbonFunction(Editor, "CreateRectangle")
        For Each Corner In {New Point(100, 100), New Point(160, 140), New Point(250, 100), New Point(300, 160)}
            VeltaNoTestSession.Click(Fixture.Display(), Corner)
        Next
        ' Selection mode ends the drawing, so the following drag selects instead of drawing.
        VeltaNoTestSession.RunRibbonFunction(Editor, "SelectionMode")
        Assert.Equal(2, Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Count())
        ' The window from (60, 60) to (400, 300) encloses every corner clicked above.
        Drag(Fixture.Display(), New Point(60, 60), New Point(400, 300))
        VeltaNoTestSession.RunRibbonFunction(Editor, Command)
        ' A title block is made at once, with no click.
        If Command = "CreateTitleBlock" Then Return Nothing
        ' The click after the command sets the block's insertion point (on the grid).
        VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 200))
        ' A grouping is not a work block, so the caller looks for it on the sheet or in the
        ' library itself.
        If Command = "CreateGraphicalGrouping" Then Return Nothing
        ' Assert.Single fails if the sheet holds no work block, or more than one.
        Return Assert.Single(Sheet.Children.List.OfType(Of VeltaNoWorkBlock))
    End Function

    <Fact>
    Public Sub DrawnObjectsAreGroupedIntoABlock()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Fixture.CreateProject())
            Dim Block As VeltaNoWorkBlock = DrawBlock(Fixture, Sheet)
            ' The block holds the two drawn rectangles; the sheet holds them no more.
            Assert.Equal(2, Block.Children.List.OfType(Of VeltaNoRectangleObject).Count())
            Assert.Empty(Sheet.Children.List.OfType(Of VeltaNoRectangleObject))
            ' The display click at (200, 200) is converted to a model position, which is the
            ' reference for where the block was inserted.
            Dim Clicked As Point = Fixture.Display().RootGraphicalEditorItem.GetScaledMousePosition(New Point(200, 200), True)
            ' A margin of 300 model units either way allows for the insertion point being snapped
            ' to the grid.
            Assert.InRange(Block.StoredPosition.X, Clicked.X - 300, Clicked.X + 300)
            Assert.InRange(Block.StoredPosition.Y, Clicked.Y - 300, Clicked.Y + 300)

            ' With the new block selected, each click adds a connection point where it lands.
            Editor.SetRibbon()
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddConnectionPoint")
            Dim ClickedPoints As New List(Of Point)
            For Each P In {New Point(100, 120), New Point(300, 130)}
                VeltaNoTestSession.Click(Fixture.Display(), P)
                ' Each click's model position is recorded, in click order, for comparison with the
                ' points' positions on the sheet.
                ClickedPoints.Add(Fixture.Display().RootGraphicalEditorItem.GetScaledMousePosition(P, True))
            Next
            ' Each of the two clicks added exactly one connection point.
            Assert.Equal(2, Block.ConnectionPoints.Count)
            ' Stored in the block, each point stays where it was clicked on the sheet.
            Assert.Equal(ClickedPoints, Block.ConnectionPoints.List.Cast(Of VeltaNoConnectionPoint).Select(Function(Point) Point.AbsolutePosition(Sheet)))
        End Using
    End Sub

    <Fact>
    Public Sub ComponentGetsALayoutThatOpensInTheLayoutView()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            ' Two components are created, and the first one whose class is Component is used.
            For Count As Integer = 1 To 2
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Component")
            Next
            ' The Components query puts the components in the tree so one can be selected.
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Components")
            Dim Motor As VeltaNoWorkObject = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).First(Function(Child) Child.Class.Name = "Component")
            Fixture.SelectInTree(Motor)
            ' The layout block is created under Motor, and Motor then holds exactly one layout.
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Layout block")
            Dim Layout As VeltaNoLayoutBlock = Assert.Single(Motor.ChildrenLayouts.List.Cast(Of VeltaNoLayoutBlock))
            ' A new layout block measures 4000 by 4000 model units.
            Assert.Equal({4000, 4000}, {Layout.Width, Layout.Height})

            Fixture.SelectInTree(Project)
            Fixture.SelectInTree(Motor)
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenLayoutView")
            ' The layout view's root object is the same layout instance, not a copy.
            Assert.Same(Layout, Editor.MainEditorContainer.ViewTray.ActiveView.RootObject)

            ' The layout placed on a sheet: the click after the command inserts its representation.
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            Fixture.SelectInTree(Motor)
            ' The Layout query must show the layout in the tree before it can be selected.
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Layout")
            Fixture.SelectInTree(Layout)
            ' The sheet is picked in the explorer the command shows.
            Fixture.ExplorerAnswers.Enqueue(Sheet.DisplayedLabel)
            VeltaNoTestSession.RunRibbonFunction(Editor, "InsertLayoutRepresentation")
            ' The click at (200, 150) on the sheet's display is what inserts the representation.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 150))
            Dim Representation As VeltaNoLayoutRepresentation = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoLayoutRepresentation))
            ' RepresentationOf links the representation back to the same layout object.
            Assert.Same(Layout, Representation.RepresentationOf)
        End Using
    End Sub

    <Fact>
    Public Sub BlockIsSavedIntoTheLibraryFolderPickedInTheSelector()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ClickLibraryHeader(Editor)
            ' Motors and Relays are created so the test can check that only the expanded folder
            ' receives the block.
            For Each Name As String In {"Motors", "Relays"}
                Fixture.Answers.Enqueue(Name)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLibraryFolder")
            Next
            Dim Folders As List(Of VeltaNoLibraryFolder) = Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).ToList
            Dim Relays As VeltaNoLibraryFolder = Folders.Single(Function(Folder) Folder.Name = "Relays")
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Fixture.CreateProject())
            Dim Block As VeltaNoWorkBlock = DrawBlock(Fixture, Sheet)
            ' (100, 120) lies on the left edge of the first rectangle, which spans x 100 to 160
            ' and y 100 to 140. The click selects the block.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 120))
            Editor.SetRibbon()

            ' The selector: first confirmed with no folder expanded (refused), then with Relays expanded.
            Dim Refused As Boolean = False
            Fixture.DialogHandler = Function(Dialog)
                                        Dim Selector As GalveLix.VeltaNoLibrarySelector = TryCast(Dialog, GalveLix.VeltaNoLibrarySelector)
                                        If Selector Is Nothing OrElse Not Selector.Visible Then Return False
                                        If Not Refused Then
                                            Refused = True
                                            ' The handler is cleared during ValidateSelection, so
                                            ' any dialog raised by that call is not routed back
                                            ' into this same lambda.
                                            Fixture.DialogHandler = Nothing
                                            Selector.ValidateSelection()
                                            ' From now on, only this same selector is handled.
                                            ' Relays is expanded so the next validation picks it.
                                            Fixture.DialogHandler = Function(Again) Again Is Selector AndAlso ExpandAndValidate(Selector, Relays)
                                            Return True
                                        End If
                                        Return False
                                    End Function
            ' The file is named Starter in the catalogue folder of the block's class. Its name
            ' without the extension becomes the catalogue ID.
            Dim CataloguePath As String = Path.Combine(Block.Class.Catalogue.Path, "Starter.VeltaNoFile")
            ' The path is queued as the answer to the file dialog that SaveAs opens.
            Fixture.FileAnswers.Enqueue(CataloguePath)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Fixture.DialogHandler = Nothing
            Assert.True(File.Exists(CataloguePath))
            Dim Saved As VeltaNoGraphicalObject = Assert.Single(Relays.GetAllThumbnails.List.Cast(Of VeltaNoGraphicalObject))
            ' The catalogue ID read from the saved thumbnail is "Starter", taken from the file
            ' name.
            Assert.Equal("Starter", Saved.CatalogueIDProperty.GetValue(Saved, True))
            ' The folder left collapsed, Motors, received nothing.
            Assert.Empty(Folders.Single(Function(Folder) Folder.Name = "Motors").GetAllThumbnails.List)

            ' Relays deleted from the panel (a right click on its header, Delete, Yes): no exception
            ' comes to the handler the program's start joins, and no other question follows.
            Dim Errors As New List(Of Exception)
            ' Exceptions reaching Application.ThreadException are collected. The handler is
            ' removed again after Delete.
            Dim Watch As New Threading.ThreadExceptionEventHandler(Sub(Sender, Args) Errors.Add(Args.Exception))
            AddHandler Application.ThreadException, Watch
            ' A right click 20 px in and 5 px down on Relays's header, in the folder tray.
            VeltaNoTestSession.Click(Fixture.LibraryFolderTray(), New Point(Relays.HeaderDisplayedArea.X + 20, Relays.HeaderDisplayedArea.Y + 5), MouseButtons.Right)
            ' The window list is cleared, so the assertion below sees only the windows that Delete
            ' opens.
            Fixture.ClosedWindows.Clear()
            Fixture.MessageAnswers.Enqueue("Yes")
            Editor.SetRibbon()
            VeltaNoTestSession.RunRibbonFunction(Editor, "Delete")
            RemoveHandler Application.ThreadException, Watch
            Assert.Empty(Errors)
            ' Exactly one window closed, the message box answered Yes. No other question followed.
            Assert.Equal({"VeltaNoMessageBox: Yes"}, Fixture.ClosedWindows)
            ' Relays is gone, and Motors and Symbols remain.
            Assert.Equal({"Motors", "Symbols"}, Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).Select(Function(Folder) Folder.Name).OrderBy(Function(Name) Name))
        End Using
    End Sub

    <Fact>
    Public Sub TwoConnectionPointsOfABlockOpenedFromTheLibraryBecomeANOContact()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ClickLibraryHeader(Editor)
            Fixture.Answers.Enqueue("Relays")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLibraryFolder")
            Dim Relays As VeltaNoLibraryFolder = Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.GetLibraryFolderByName("Relays")
            Dim Block As VeltaNoWorkBlock = DrawBlock(Fixture, Fixture.CreateSheet(Fixture.CreateProject()))
            Editor.SetRibbon()
            ' Each of the two clicks adds a connection point to the selected block.
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddConnectionPoint")
            For Each P In {New Point(100, 120), New Point(300, 130)}
                VeltaNoTestSession.Click(Fixture.Display(), P)
            Next
            ' The block saved into the library, then opened in its own view.
            VeltaNoTestSession.RunRibbonFunction(Editor, "SelectionMode")
            ' The click on the first rectangle's edge selects the block again before SaveAs.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 120))
            Editor.SetRibbon()
            Fixture.DialogHandler = Function(Dialog) TypeOf Dialog Is GalveLix.VeltaNoLibrarySelector AndAlso Dialog.Visible AndAlso ExpandAndValidate(Dialog, Relays)
            Fixture.FileAnswers.Enqueue(Path.Combine(Block.Class.Catalogue.Path, "Relay.VeltaNoFile"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Editor.SetRibbon()
            ' With the block still selected, it is opened in its own view, whose root is read
            ' below.
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEditableGraphicalObject")
            Dim Opened As VeltaNoWorkBlock = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject

            ' With connection points shown, each is clicked where the display shows it; the first is
            ' added back as a click with Ctrl held adds it.
            VeltaNoTestSession.RunRibbonFunction(Editor, "ShowOrHideConnectionPoints")
            Dim Root = Fixture.Display().RootGraphicalEditorItem
            ' O and U are the model positions of the display points (0, 0) and (1000, 1000). They
            ' give the display-to-model mapping used to invert positions below.
            Dim O As Point = Root.GetScaledMousePosition(New Point(0, 0), False), U As Point = Root.GetScaledMousePosition(New Point(1000, 1000), False)
            Dim First As IVeltaNoUIItem = Nothing
            For Each Point As VeltaNoConnectionPoint In Opened.ConnectionPoints.List
                Dim At As Point = Point.Position(Opened)
                ' The model-to-display inverse is x = (At.X - O.X) * 1000 / (U.X - O.X). For
                ' example, O.X=0, U.X=2000 and At.X=500 give 250 px.
                VeltaNoTestSession.Click(Fixture.Display(), New Point(CInt((At.X - O.X) * 1000 / (U.X - O.X)), CInt((At.Y - O.Y) * 1000 / (U.Y - O.Y))))
                ' Each click selects exactly the connection point it aimed at.
                Assert.Same(Point, Editor.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject)
                ' The first point's UI item is kept. After the second click replaces the
                ' selection, the first is added back, so both points are selected.
                If First Is Nothing Then First = Editor.SelectedVeltaNoUIItems.InnerList(0) Else Editor.AddToSelectedItems(First, True, True)
            Next
            Editor.SetRibbon()
            ' The explorer that CreateNOContact shows is confirmed with its default selection.
            Fixture.DialogHandler = Function(Dialog) TypeOf Dialog Is GalveLix.VeltaNoExplorerForm AndAlso Dialog.Visible AndAlso ExplorerOK(Dialog)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateNOContact")
            Fixture.DialogHandler = Nothing
            ' The opened block now holds one group of class NO.
            Dim Contact As VeltaNoConnectionPointGroup = Assert.Single(Opened.Children.List.OfType(Of VeltaNoConnectionPointGroup))
            Assert.Equal("NO", Contact.Class.Name)
            Assert.Equal(2, Contact.GroupedConnectionPoints.Count)
            ' The group contains every connection point of the block.
            Assert.True(Opened.ConnectionPoints.List.Cast(Of Object).All(Function(Point) Contact.GroupedConnectionPoints.List.Contains(Point)))
        End Using
    End Sub

    ''' <summary>
    ''' Confirms the explorer's current selection, and returns True so that the handler reports the
    ''' dialog as handled.
    ''' </summary>
    Private Shared Function ExplorerOK(Dialog As GalveLix.VeltaNoExplorerForm) As Boolean
        Dialog.ValidateSelection()
        Return True
    End Function

    <Fact>
    Public Sub LibrarySelectorLaysItsPanelOutAndIsCancelled()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ' The selector's library panel, sized while the selector is made and shown, still lays
            ' out when asked (its layout is not left suspended).
            Dim LaidOut As Boolean = False
            Fixture.DialogHandler = Function(Dialog)
                                        Dim Selector As GalveLix.VeltaNoLibrarySelector = TryCast(Dialog, GalveLix.VeltaNoLibrarySelector)
                                        If Selector Is Nothing OrElse Not Selector.Visible Then Return False
                                        ' The handler is cleared at once, so it acts on only the
                                        ' first visible selector.
                                        Fixture.DialogHandler = Nothing
                                        Dim Panel As Control = CType(Selector.LibraryEditor, Control)
                                        AddHandler Panel.Layout, Sub() LaidOut = True
                                        ' WinForms does not raise Layout from PerformLayout while
                                        ' layout is suspended, so LaidOut being True shows that it
                                        ' is not suspended.
                                        Panel.PerformLayout()
                                        ' The selector is closed without validating, which is a
                                        ' cancel.
                                        Selector.Close()
                                        Return True
                                    End Function
            ' A cancelled selector makes AskForLibraryFolder return Nothing.
            Assert.Null(Editor.AskForLibraryFolder())
            Assert.True(LaidOut)
        End Using
    End Sub

    ''' <summary>
    ''' The folder that is expanded when the selection is validated is the one the selector returns.
    ''' </summary>
    Private Shared Function ExpandAndValidate(Selector As GalveLix.VeltaNoLibrarySelector, Folder As VeltaNoLibraryFolder) As Boolean
        ' Expanding happens before validating, because validating with no folder expanded is
        ' refused.
        Folder.Expanded = True
        Selector.ValidateSelection()
        Return True
    End Function

    <Fact>
    Public Sub DrawnObjectsBecomeASubSchematicSavedIntoTheLibraryFolderPicked()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ClickLibraryHeader(Editor)
            For Each Name As String In {"Motors", "Circuits"}
                Fixture.Answers.Enqueue(Name)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLibraryFolder")
            Next
            Dim Circuits As VeltaNoLibraryFolder = Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.LibraryFolders.List.Cast(Of VeltaNoLibraryFolder).Single(Function(Folder) Folder.Name = "Circuits")
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Fixture.CreateProject())
            ' The file goes into the catalogue folder of the "Graphical grouping" class and gives
            ' the catalogue ID "Starter circuit".
            Dim CataloguePath As String = Path.Combine(Fixture.Session.Environment(True).GetClassByName("Graphical grouping").Catalogue.Path, "Starter circuit.VeltaNoFile")
            Fixture.FileAnswers.Enqueue(CataloguePath)
            ' The handler is set before DrawBlock, because the selector appears while the grouping
            ' is being made.
            Fixture.DialogHandler = Function(Dialog) TypeOf Dialog Is GalveLix.VeltaNoLibrarySelector AndAlso Dialog.Visible AndAlso ExpandAndValidate(Dialog, Circuits)
            ' The click after the command sets the insertion point; the file is named in the save dialog.
            DrawBlock(Fixture, Sheet, "CreateGraphicalGrouping")
            Fixture.DialogHandler = Nothing
            ' The save wrote the file.
            Assert.True(File.Exists(CataloguePath))
            Dim Saved As VeltaNoGraphicalGrouping = Assert.Single(Circuits.GetAllThumbnails.List.OfType(Of VeltaNoGraphicalGrouping))
            Assert.Equal("Starter circuit", Saved.CatalogueIDProperty.GetValue(Saved, True))
            ' The saved grouping holds copies of the two drawn rectangles.
            Assert.Equal(2, Saved.Children.List.OfType(Of VeltaNoRectangleObject).Count())
            ' The drawn objects stay on the sheet; grouped again with the save dialog cancelled, nothing more is saved.
            Drag(Fixture.Display(), New Point(60, 60), New Point(400, 300))
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateGraphicalGrouping")
            ' No file answer is queued this time, so the Save As dialog is cancelled.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 200))
            Assert.Contains("DialogForm: Save As", Fixture.ClosedWindows)
            Assert.Single(Circuits.GetAllThumbnails.List)
            ' The catalogue folder still holds only the first saved file.
            Assert.Single(Directory.GetFiles(Path.GetDirectoryName(CataloguePath)))
        End Using
    End Sub

    <Fact>
    Public Sub ThumbnailOfASavedBlockIsResizedRotatedAndOpenedAndUnusedFilesAreCleaned()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ClickLibraryHeader(Editor)
            Fixture.Answers.Enqueue("Relays")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLibraryFolder")
            Dim Relays As VeltaNoLibraryFolder = Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.GetLibraryFolderByName("Relays")
            Dim Block As VeltaNoWorkBlock = DrawBlock(Fixture, Fixture.CreateSheet(Fixture.CreateProject()))
            ' The click selects the block on the sheet before SaveAs.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 120))
            Editor.SetRibbon()
            Fixture.DialogHandler = Function(Dialog) TypeOf Dialog Is GalveLix.VeltaNoLibrarySelector AndAlso Dialog.Visible AndAlso ExpandAndValidate(Dialog, Relays)
            Fixture.FileAnswers.Enqueue(Path.Combine(Block.Class.Catalogue.Path, "Relay.VeltaNoFile"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Fixture.DialogHandler = Nothing
            Fixture.PickThumbnail(Assert.Single(Relays.GetAllThumbnails.List.Cast(Of VeltaNoGraphicalObject)))
            ' Large then Small, so the final size is Small.
            For Each Size In {"Large", "Small"}
                VeltaNoTestSession.RunRibbonFunction(Editor, "Make" & Size & "Thumbnail")
            Next
            Dim Thumbnail As VeltaNoGraphicalObject = Assert.Single(Relays.GetAllThumbnails.List.Cast(Of VeltaNoGraphicalObject))
            Assert.Equal(VeltaNoLibraryFolder.ThumbnailSizes.Small, Relays.GetThumbnailSize(Thumbnail))
            ' The editor's rotate check allows the picked thumbnail, as a selected block.
            Assert.True(Editor.CheckForRotateEnable())
            ' Two left turns and one right turn leave a net turn of one left. The assertion shows
            ' a left turn counts as +90: 90 + 90 - 90 = 90.
            For Each Rotation In {"Rotate90Left", "Rotate90Left", "Rotate90Right"}
                VeltaNoTestSession.RunRibbonFunction(Editor, Rotation)
            Next
            ' The angle is read with Nothing as its argument and rounded to an integer.
            Assert.Equal(90, CInt(Thumbnail.Angle(Nothing)))

            ' "Open block" with the thumbnail picked opens the saved block in its own view.
            Assert.IsType(Of GalveLix.VeltaNoThumbnailViewerItem)(Assert.Single(Editor.SelectedVeltaNoUIItems.InnerList))
            Editor.SetRibbon()
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEditableGraphicalObject")
            Dim Opened As VeltaNoWorkBlock = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject
            ' The view opens the very file the thumbnail refers to.
            Assert.Equal(Thumbnail.FilePath, Opened.FilePath)
            Assert.Equal(2, Opened.Children.List.OfType(Of VeltaNoRectangleObject).Count())

            ' With the library picked, "Clean unused blocks" keeps the saved block's file while the
            ' library holds it, and deletes it once the block is removed from the library.
            Dim Saved As String = Path.Combine(Block.Class.Catalogue.Path, "Relay.VeltaNoFile")
            ' The True pass must run first. Cleaning leaves the file while the library holds the
            ' block, and the False pass then removes the thumbnail so cleaning deletes the file.
            For Each InLibrary In {True, False}
                If Not InLibrary Then
                    Fixture.PickThumbnail(Thumbnail)
                    ' Yes is queued for the message box that Delete shows.
                    Fixture.MessageAnswers.Enqueue("Yes")
                    VeltaNoTestSession.RunRibbonFunction(Editor, "Delete")
                End If
                ' The library header is clicked so the library is picked when CleanUnusedBlocks
                ' runs.
                ClickLibraryHeader(Editor)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CleanUnusedBlocks")
                Assert.Equal(InLibrary, File.Exists(Saved))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DrawnObjectsBecomeATitleBlock()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Fixture.CreateProject())
            ' A title block needs no insertion click, so DrawBlock returns right after the
            ' command.
            DrawBlock(Fixture, Sheet, "CreateTitleBlock")
            Dim TitleBlock As VeltaNoTitleBlock = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoTitleBlock))
            Assert.Equal(2, TitleBlock.Children.List.OfType(Of VeltaNoRectangleObject).Count())
            Assert.Empty(Sheet.Children.List.OfType(Of VeltaNoRectangleObject))
            ' A title block draws its contour.
            Assert.True(TitleBlock.DrawContour)
        End Using
    End Sub

    <Fact>
    Public Sub SubSchematicUnderASystemIsImplementedOnItsSheetAtTheClick()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ClickLibraryHeader(Editor)
            Fixture.Answers.Enqueue("Circuits")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLibraryFolder")
            Dim Circuits As VeltaNoLibraryFolder = Editor.MainEditorContainer.LibraryEditor.CurrentLibrary.GetLibraryFolderByName("Circuits")
            Fixture.SelectInTree(Session)
            ' The system is created under the session, and Single expects it to be the only one.
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|System")
            Dim Pump As VeltaNoSystem = Session.GetWorkObjects().OfType(Of VeltaNoSystem).Single()
            ' The sheet is made under the system with the "A4" argument.
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Pump, "A4")
            Fixture.DialogHandler = Function(Dialog) TypeOf Dialog Is GalveLix.VeltaNoLibrarySelector AndAlso Dialog.Visible AndAlso ExpandAndValidate(Dialog, Circuits)
            Fixture.FileAnswers.Enqueue(Path.Combine(Session.Environment(True).GetClassByName("Graphical grouping").Catalogue.Path, "Starter circuit.VeltaNoFile"))
            ' The selector handler stays set until after the later SaveAs, so the block is also
            ' saved into Circuits.
            DrawBlock(Fixture, Sheet, "CreateGraphicalGrouping")
            ' The drawn objects left on the sheet become a block, saved and opened in its own view.
            Drag(Fixture.Display(), New Point(60, 60), New Point(400, 300))
            ' The rectangles left on the sheet are grouped into a block, inserted by the click at
            ' (200, 200) and selected by the click at (100, 120).
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateGraphicalBlock")
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 200))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 120))
            Editor.SetRibbon()
            ' The block's file goes into the "Work block" class catalogue folder under the name
            ' Relay.
            Fixture.FileAnswers.Enqueue(Path.Combine(Session.Environment(True).GetClassByName("Work block").Catalogue.Path, "Relay.VeltaNoFile"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Fixture.DialogHandler = Nothing
            Editor.SetRibbon()
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEditableGraphicalObject")
            Dim Block As VeltaNoWorkBlock = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject

            ' The sub-schematic opened from the library, copied, and pasted on the system.
            Fixture.PickThumbnail(Circuits.GetAllThumbnails.List.OfType(Of VeltaNoGraphicalGrouping).Single())
            Editor.SetRibbon()
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEditableGraphicalObject")
            ' The opened grouping's root object is selected so Copy takes it.
            Fixture.SelectRows(Nothing, Editor.MainEditorContainer.ViewTray.ActiveView.RootObject)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Copy")
            Fixture.SelectInTree(Pump)
            ' Paste puts the copy under Pump, where it waits to be placed.
            VeltaNoTestSession.RunRibbonFunction(Editor, "Paste")
            Dim SubSchematic As VeltaNoGraphicalGrouping = Pump.Children.List.OfType(Of VeltaNoGraphicalGrouping).Single()

            ' The system's tab shows its sub-schematic: picked, "Insert system's sub-schematic", then a click in a view.
            Fixture.SelectRows(Editor.MainEditorContainer.ViewTray.AddView(Pump), SubSchematic)
            VeltaNoTestSession.RunRibbonFunction(Editor, "InsertSystemSubSchematic")
            Dim Tabs = Editor.MainEditorContainer.ViewTray.ViewTabTray.Tabs.Cast(Of GalveLix.VeltaNoViewTab)
            ' In the block's view it is refused with a message; it stays under the system, still to be placed.
            Tabs.Single(Function(Tab) Tab.View.RootObject Is Block).Activate()
            ' Message boxes are counted before the click, so the assertion sees exactly one more.
            Dim Boxes As Integer = Fixture.ClosedWindows.Where(Function(Closed) Closed.StartsWith("VeltaNoMessageBox")).Count()
            VeltaNoTestSession.Click(Fixture.Display(), New Point(500, 400))
            Assert.Equal(Boxes + 1, Fixture.ClosedWindows.Where(Function(Closed) Closed.StartsWith("VeltaNoMessageBox")).Count())
            Assert.Same(Pump, SubSchematic.Parent)
            ' The block view's content is unchanged.
            Assert.Empty(Block.Children.List.OfType(Of VeltaNoGraphicalGrouping))
            ' On the sheet it is placed at the click, with its content, still owned by the system.
            Tabs.Single(Function(Tab) Tab.View.RootObject Is Sheet).Activate()
            VeltaNoTestSession.Click(Fixture.Display(), New Point(500, 400))
            ' The sheet now holds one placed grouping with its two rectangles.
            Dim Placed As VeltaNoGraphicalGrouping = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoGraphicalGrouping))
            Assert.Equal(2, Placed.Children.List.OfType(Of VeltaNoRectangleObject).Count())
            ' At the clicked point, snapped to the grid (1 mm).
            Dim At As Point = Fixture.Display().RootGraphicalEditorItem.GetScaledMousePosition(New Point(500, 400), False)
            ' The grid is 100 model units. For example, (1234, 567) snaps to (1200, 600).
            ' Math.Round rounds halves to even, so 1250 gives 12.5, then 12, then 1200.
            Assert.Equal(New Point(CInt(Math.Round(At.X / 100) * 100), CInt(Math.Round(At.Y / 100) * 100)), Placed.Position(Sheet))
            Assert.Same(Pump, Placed.SystemOwner)
            Assert.Empty(Pump.Children.List.OfType(Of VeltaNoGraphicalGrouping))
            ' No graphical object is left waiting for placement.
            Assert.Equal(0, Editor.GraphicalObjectsToImplement.Count)
            ' An empty idle function means the display has no placement still pending.
            Assert.Equal("", Fixture.Display().CurrentIdleFunction)
        End Using
    End Sub

    <Fact>
    Public Sub ComponentClassGetsItsTemplateBlockFromTheLibrarySymbol()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            CreateClass(Fixture, "Motor")
            Dim Motor As VeltaNoClass = Session.Environment(True).GetClassByName("Motor")
            ' The session's current library holds the class folders checked below.
            Dim Library As VeltaNoLibrary = Session.CurrentLibrary
            ' The class list closed without a pick: nothing is made.
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenTemplateBlockForClass")
            Assert.Contains(Fixture.ClosedWindows, Function(Closed) Closed.StartsWith("VeltaNoExplorerForm"))
            ' No class folder refers to Motor yet.
            Assert.Empty(Library.LibraryClassFolders.List.Cast(Of VeltaNoLibraryClassFolder).Where(Function(Folder) Folder.ReferencedClass Is Motor))
            ' Motor picked: the component symbol is copied into Motor's own class folder, saved, and opened.
            Fixture.ExplorerAnswers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenTemplateBlockForClass")
            ' Motor now has its own class folder, which holds the template.
            Dim MotorFolder As VeltaNoLibraryClassFolder = Library.GetLibraryClassFolderForClass(Motor)
            Assert.Same(Motor, MotorFolder.ReferencedClass)
            Dim Template As VeltaNoWorkBlock = Assert.Single(MotorFolder.ChildrenGraphicalObjects.List.Cast(Of VeltaNoWorkBlock))
            ' The template's name is "TemplateBlockForMotor", built from the class name.
            Assert.Equal("TemplateBlockForMotor", Template.Name)
            ' The template was saved to its full file path.
            Assert.True(File.Exists(Template.GetFullFilePath()))
            Dim Opened As VeltaNoWorkBlock = Editor.MainEditorContainer.ViewTray.ActiveView.RootObject
            Assert.Equal(Template.FilePath, Opened.FilePath)
            ' The copied symbol holds a single rectangle.
            Assert.Single(Opened.Children.List.OfType(Of VeltaNoRectangleObject))
            ' Asked again, Motor's own block is opened; no other is made.
            Fixture.ExplorerAnswers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenTemplateBlockForClass")
            ' Asking a second time made no further block in Motor's folder.
            Assert.Single(MotorFolder.ChildrenGraphicalObjects.List)
            ' The active view opened the existing template's file again.
            Assert.Equal(Template.FilePath, CType(Editor.MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoWorkBlock).FilePath)
        End Using
    End Sub

End Class
