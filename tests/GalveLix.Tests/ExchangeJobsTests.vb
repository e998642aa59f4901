Imports ElviNo

''' <summary>
''' DWG/DXF export and import, wiring import, packages, time machine and restart, run
''' from the editor behind the licence check.
''' </summary>
Public Class ExchangeJobsTests

    ''' <summary>
    ''' A saved project's ribbon exports its sheets, one DXF file per sheet named after the
    ''' project's ID and the sheet, into "&lt;project&gt; DXF exported files" beside the project file: each
    ''' file is ASCII DXF holding its sheet's drawing (a line as a 2D polyline, a filled polyline
    ''' with its hatch, a circle, an arc, an ellipse, a text as MTEXT and an image with its frame,
    ''' the picture copied into "Referenced images"). The DWG export writes the same sheets
    ''' through the DWG writer (the stand-in writes DXF text under the .dwg name). Exporting again
    ''' asks before overwriting; without a Yes the files stay as they were.
    ''' </summary>
    <Fact>
    Public Sub SheetsAreExportedToOneDxfAndOneDwgFilePerSheet()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim Logo As String = Path.Combine(Fixture.Folder, "Logo.png")
            Using Picture As New Bitmap(40, 20)
                Picture.Save(Logo)
            End Using
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            ' One kind of drawing on each sheet.
            Dim Drawings As New List(Of Func(Of VeltaNoSheet, VeltaNoObject)) From {
                Function(Sheet) New VeltaNoLineSegmentObject(Sheet, New Point(1000, 1000), New Point(5000, 0)),
                Function(Sheet)
                    Dim Outline As New VeltaNoPolylineObject(Sheet, "Polyline", New List(Of Point) From {New Point(2000, 2000), New Point(3000, 0), New Point(0, 3000)})
                    Outline.Closed = True
                    Outline.Fill = True
                    Return Outline
                End Function,
                Function(Sheet) New VeltaNoCircleRadiusObject(Sheet, New Point(8000, 8000), New Point(1000, 0)),
                Function(Sheet) New VeltaNoArcObject(Sheet, New Point(12000, 8000), New Point(1000, 1000), New Point(2000, 0)),
                Function(Sheet) New VeltaNoEllipseObject(Sheet, New Point(15000, 8000), New Point(4000, 2000)),
                Function(Sheet) New VeltaNoTextObject(Sheet, "Pump 1", New Point(2000, 12000)),
                Function(Sheet) New VeltaNoImageObject(Sheet, New Point(3000, 3000), New Point(4000, 2000), "Image object", Logo)}
            For Each Drawing As Func(Of VeltaNoSheet, VeltaNoObject) In Drawings
                Drawing(Fixture.CreateSheet(Project))
            Next
            Fixture.SelectInTree(Session)
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExportWorkObjectToDXF")
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExportWorkObjectToDWG")

            Assert.Equal(2, Messages.Where(Function(Text) Text = "Export done!").Count)
            Dim DxfFolder As String = Path.Combine(Fixture.Folder, "Alpha DXF exported files")
            Dim Expected As String()() = {New String() {"POLYLINE"}, New String() {"HATCH", "POLYLINE"}, New String() {"CIRCLE"}, New String() {"ARC"},
                                          New String() {"ELLIPSE"}, New String() {"MTEXT"}, New String() {"IMAGE", "POLYLINE"}}
            For SheetNumber As Integer = 1 To Expected.Length
                Assert.Equal(Expected(SheetNumber - 1), DxfEntities(Path.Combine(DxfFolder, "Alpha_" & SheetNumber & " - .dxf")))
                Assert.Equal(Expected(SheetNumber - 1), DxfEntities(Path.Combine(Fixture.Folder, "Alpha DWG exported files", "Alpha_" & SheetNumber & " - .dwg")))
            Next
            Assert.True(File.Exists(Path.Combine(DxfFolder, "Referenced images", "Logo.png")))
            Assert.Contains("Pump 1", File.ReadAllText(Path.Combine(DxfFolder, "Alpha_6 - .dxf")))
            ' The coordinates are written in the session's unit (mm), and the header's $INSUNITS says so (4).
            Dim Header As String() = File.ReadAllLines(Path.Combine(DxfFolder, "Alpha_1 - .dxf"))
            Assert.Equal("4", Header(Array.IndexOf(Header, "$INSUNITS") + 2).Trim)

            Dim Exported As Date = File.GetLastWriteTime(Path.Combine(DxfFolder, "Alpha_1 - .dxf"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExportWorkObjectToDXF")
            Assert.Equal("Previously exported files will be overwritten.  Do you wish to continue?", Messages.Last())
            Assert.Equal(Exported, File.GetLastWriteTime(Path.Combine(DxfFolder, "Alpha_1 - .dxf")))
        End Using
    End Sub

    ''' <summary>
    ''' A sheet's title block is exported as the sheet shows it: the coordinates of a new block are
    ''' hidden, and none are in the file; once shown, their row separators are exported as the
    ''' column ones are (the class's 8 columns and 6 rows, in both bands).
    ''' </summary>
    <Fact>
    Public Sub TitleBlockCoordinatesAreExportedAsTheSheetShowsThem()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Fixture.DialogHandler = AnswerMessages(New List(Of String), "Previously exported")
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Project)
            Dim Drawn As New List(Of VeltaNoGraphicalObject) From {New VeltaNoLineSegmentObject(Sheet, New Point(1000, 1000), New Point(5000, 0))}
            Dim TitleBlock As VeltaNoTitleBlock = CType(VeltaNoGraphicalBlock.CreateBlock(Sheet, Drawn, Sheet, Session.Environment(True).GetClassByName("Title Block")), VeltaNoTitleBlock)
            Dim Dxf As String = Path.Combine(Fixture.Folder, "Alpha DXF exported files", "Alpha_1 - .dxf")
            For Each Shown As Boolean In {False, True}
                TitleBlock.ShowCoordinates = Shown
                Fixture.SelectInTree(Session)
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "ExportWorkObjectToDXF")
                Dim Entities As String() = DxfEntities(Dxf)
                ' The block's line and its wipe-out, then 16 column and 12 row separators.
                Assert.Equal(If(Shown, 1 + 16 + 12, 1), Entities.Count(Function(Entity) Entity = "POLYLINE"))
                If Not Shown Then Assert.Equal({"WIPEOUT", "POLYLINE"}, Entities)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The editor's DWG/DXF import reads a DXF file chosen in the open dialog, shows its
    ''' layers in the explorer with the drawing previewed on the explorer's graphical display, and
    ''' imports the entities of the layers left checked (the Notes layer is unchecked by a click on
    ''' its box) as the program's drawing objects in a graphical block named after the file, whose
    ''' view opens in the editor. Millimetre units: 1 mm is 100 drawing units.
    ''' </summary>
    <Fact>
    Public Sub DxfDrawingIsImportedLayerByLayerAsDrawingObjects()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Drawing As String = Path.Combine(Fixture.Folder, "Pump room.dxf")
            File.WriteAllText(Drawing, String.Join(vbLf, DxfDrawing))
            Dim Layers As New List(Of String)
            Dim Previewed As VeltaNoDrawingImport = Nothing
            Fixture.DialogHandler = Function(Shown As Form)
                                        Dim Explorer As GalveLix.VeltaNoExplorerForm = TryCast(Shown, GalveLix.VeltaNoExplorerForm)
                                        If Explorer Is Nothing Then Return False
                                        Dim Rows = Explorer.MainView.TreeView.RootRow.ExecutedQueries(0).Rows
                                        Layers.AddRange(Rows.Select(Function(Row) Row.SourceVeltaNoObject.DisplayedLabel))
                                        Previewed = Explorer.MainView.GraphicalDisplay.SourceVeltaNoDrawingImport
                                        ClickCheckBox(Rows.Single(Function(Row) Row.SourceVeltaNoObject.DisplayedLabel = "Notes"))
                                        VeltaNoTestSession.RunRibbonFunction(Explorer, "ValidateSelection")
                                        Return True
                                    End Function
            Fixture.FileAnswers.Enqueue(Drawing)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportDwgOrDxf")

            Assert.Equal({"0", "Walls", "Notes"}, Layers)
            Assert.Equal("Pump room.dxf", Previewed.DisplayedLabel)
            Dim Block As VeltaNoGraphicalBlock = Assert.IsAssignableFrom(Of VeltaNoGraphicalBlock)(Fixture.Display().SourceVeltaNoObject)
            Assert.Equal("Pump room", Block.Name)
            Dim Imported As List(Of VeltaNoObject) = Block.Children.List.OfType(Of VeltaNoDrawingObject).Cast(Of VeltaNoObject).ToList()
            Assert.Equal({"VeltaNoLineSegmentObject", "VeltaNoPolylineObject", "VeltaNoCircleRadiusObject", "VeltaNoArcObject", "VeltaNoEllipseObject"}, Imported.Select(Function(Shown) Shown.GetType.Name))
            Dim Line As VeltaNoLineSegmentObject = Imported.OfType(Of VeltaNoLineSegmentObject).Single()
            Assert.Equal(New Point(10000, 0), Line.ConstructionPoints.List.Cast(Of VeltaNoConstructionPoint).Last().StoredPosition)
            Assert.True(Imported.OfType(Of VeltaNoPolylineObject).Single().Closed)
            Assert.Equal("Room A", Assert.Single(Block.Children.List.OfType(Of VeltaNoTextObject)).Value)
        End Using
    End Sub

    ''' <summary>
    ''' The import refuses what it cannot read: a file of another type (the code's message on the
    ''' file type), and a binary DWG file, which the DWG reader refuses (the code's read error).
    ''' </summary>
    <Fact>
    Public Sub DrawingImportRefusesFilesItCannotRead()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim Notes As String = Path.Combine(Fixture.Folder, "Pump room.txt")
            File.WriteAllText(Notes, "Pump 1")
            Dim Binary As String = Path.Combine(Fixture.Folder, "Pump room.dwg")
            File.WriteAllBytes(Binary, System.Text.Encoding.ASCII.GetBytes("AC1018").Concat(New Byte(127) {}).ToArray())
            For Each Drawing As String In {Notes, Binary}
                Fixture.FileAnswers.Enqueue(Drawing)
                VeltaNoTestSession.RunRibbonFunction(Editor, "ImportDwgOrDxf")
            Next
            Assert.Equal(2, Messages.Count)
            Assert.StartsWith("The selected file is not valid.", Messages(0))
            Assert.EndsWith("Import process is compitible with DWG or DXF files only.", Messages(0))
            Assert.Equal("Error attempting to read the file " & Binary & ".", Messages(1))
            Assert.Equal(0, Session.Children.List.OfType(Of VeltaNoGraphicalBlock).Count)
        End Using
    End Sub

    ''' <summary>
    ''' The wiring import of a PLC's row (its "Import wiring" ribbon item, which the
    ''' row dispatches to VeltaNoWiringImporter.ImportWiringFromFile and on to ImportFromCSV) reads
    ''' a semicolon list chosen in the open dialog: after the header, each row whose type is a class
    ''' of the environment becomes an I-O of the PLC with that ID, shown in the PLC's "Wiring list"
    ''' the import then opens; a row of another type is skipped.
    ''' </summary>
    <Fact>
    Public Sub WiringListIsImportedIntoThePLC()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim PLC As VeltaNoPLC = ProjectPLC(Fixture)
            ImportWiring(Fixture, PLC, "Type;ID", "Digital Input;I0.0", "Digital Output;Q0.1", "Valve;V1", "Analog Input;IW64")
            Assert.Equal({"Digital Input:I0.0", "Digital Output:Q0.1", "Analog Input:IW64"}, ImportedIOs(Fixture))
            Assert.Empty(Messages)
        End Using
    End Sub

    ''' <summary>A row with a single field stops the reading with the code's message; the rows before it stay imported.</summary>
    <Fact>
    Public Sub WiringImportStopsAtARowWithoutID()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim PLC As VeltaNoPLC = ProjectPLC(Fixture)
            ImportWiring(Fixture, PLC, "Type;ID", "Digital Input;I0.0", "Digital Output", "Digital Output;Q0.1")
            Assert.Equal({"Digital Input:I0.0"}, ImportedIOs(Fixture))
            Assert.Equal({"An error occured trying to read IO list."}, Messages)
        End Using
    End Sub

    ''' <summary>
    ''' A saved project is packaged from its ribbon into a .VeltaNoPackage (the zipped
    ''' package environment with PackageInfo.txt and the project in its catalogue); opened, the
    ''' package becomes an environment of its own whose project is read-only (deleting its sheet is
    ''' refused with the code's message) until its ribbon imports it into the standard environment.
    ''' </summary>
    <Fact>
    Public Sub PackagedProjectIsReadOnlyUntilImportedIntoTheStandardEnvironment()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages, "Delete sheet")
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha", Sheets:=1)
            Dim PackageFile As String = Path.Combine(Fixture.Folder, "Alpha.VeltaNoPackage")
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(PackageFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "PackageWorkObject")
            Assert.Contains("Export file " & PackageFile & " successfully created.", Messages)
            Using Zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(PackageFile)
                Dim Entries As List(Of String) = Zip.Entries.Select(Function(Entry) Entry.FullName.Substring(Entry.FullName.IndexOf("/"c) + 1)).ToList()
                Assert.Contains("PackageInfo.txt", Entries)
                Assert.Contains("EnvironmentStructure.VeltaNoFile", Entries)
                Assert.Contains("Catalogue/Project/Alpha.VeltaNoFile", Entries)
            End Using

            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(PackageFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenProject")
            Dim Packaged As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).Single(Function(Opened) Opened.Environment(True).IsPackage)
            Assert.Equal("Alpha_Package", Packaged.Environment(True).Name)
            Dim Sheet As VeltaNoSheet = Packaged.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).Single()
            Fixture.SelectInTree(Sheet)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Delete")
            Assert.Contains("Delete sheet " & Sheet.DisplayedLabel & " and everything it holds?", Messages)
            Assert.Contains("Alpha is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", Messages)

            Fixture.SelectInTree(Packaged)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportPackage")
            Assert.Contains("Package successfully imported.", Messages)
            Assert.True(File.Exists(Path.Combine(Session.Environment(True).EnvironmentPath, "Catalogue", "Project", "Alpha.VeltaNoFile")))
        End Using
    End Sub

    ''' <summary>
    ''' A package file that cannot be written (its folder is gone by the time it is written) is
    ''' told as an error (a plain message box, shown while the export runs), and the export is not
    ''' told as done. The path is handed to the export process as the ribbon's save dialog hands
    ''' it (Mono's dialog refuses a missing folder).
    ''' </summary>
    <Fact>
    Public Sub PackageThatCannotBeWrittenIsNotToldAsCreated()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha", Sheets:=1)
            Dim PackageFile As String = Path.Combine(Fixture.Folder, "Gone", "Alpha.VeltaNoPackage")
            Fixture.SelectInTree(Project)
            Dim ClosedBefore As Integer = Fixture.ClosedWindows.Count
            Dim Exporter As New VeltaNoWorkObjectExportThreadingProcess(Project, PackageFile)
            Exporter.Close()
            Assert.Contains("MessageBoxForm: VeltaNo", Fixture.ClosedWindows.Skip(ClosedBefore))
            Assert.False(File.Exists(PackageFile))
            Assert.False(Exporter.ExportResult)
            Assert.DoesNotContain("Export file " & PackageFile & " successfully created.", Messages)
        End Using
    End Sub

    ''' <summary>The editor's package import refuses a file that is no package, with its message.</summary>
    <Fact>
    Public Sub PackageImportRefusesAFileThatIsNoPackage()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            Fixture.FileAnswers.Enqueue(Project.FilePath)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportPackagedPartToCatalogue")
            Assert.Contains("The file selected is not a VeltaNo Package file.", Messages)
        End Using
    End Sub

    ''' <summary>
    ''' A saved project's previous file goes to the time machine; the Time machine ribbon
    ''' item lists the stored copies in the explorer (its "Stored files" query), the chosen copy is
    ''' restored over the file, and the session quits after starting VeltaNoRestarter.exe, leaving
    ''' the project to be reopened by the next start.
    ''' </summary>
    <Fact>
    Public Sub StoredCopyIsRestoredAndTheProgramRestarts()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages, "Are you sure you wish to restore")
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            Dim SavedFile As String = Project.FilePath
            Dim FirstVersion As Byte() = File.ReadAllBytes(SavedFile)
            Project.Class("Description").SetValue(Project, "Second version")
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Save")
            Assert.False(File.ReadAllBytes(SavedFile).SequenceEqual(FirstVersion))

            Fixture.SelectInTree(Session)
            Fixture.ExplorerAnswers.Enqueue("Alpha")
            VeltaNoTestSession.RunRibbonFunction(Editor, "DisplayeTimeMachine")

            Assert.Contains(Messages, Function(Text) Text.StartsWith("The file is restored."))
            Assert.DoesNotContain(Messages, Function(Text) Text.StartsWith("An error occured"))
            Assert.Equal(FirstVersion, File.ReadAllBytes(SavedFile))
            Assert.True(Session.SessionExiting)
            Session = Fixture.Start()
            Dim Restored As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal("", Restored.Class("Description").GetValue(Restored, True))
        End Using
    End Sub

    ''' <summary>
    ''' The time machine keeps a new copy of a file only when its latest copy is more than 8
    ''' minutes old: of three saves in a row, the first (whose stored version was written ten
    ''' minutes before) and the second store a copy, the third none.
    ''' </summary>
    <Fact>
    Public Sub TimeMachineStoresOneCopyPerEightMinutes()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            File.SetLastWriteTime(Project.FilePath, Date.Now.AddMinutes(-10))
            For Saves As Integer = 1 To 3
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "Save")
            Next
            Dim StoredFiles = Session.Environment(True).TimeMachine.ExecuteQuery("GetStoredFiles", New VeltaNoQueryResult).ResultList
            Assert.Equal(2, StoredFiles.Cast(Of VeltaNoTimeMachineStoredFile).Count(Function(Copy) Copy.StoredFilePath = Project.FilePath))
        End Using
    End Sub

    ''' <summary>
    ''' A time machine index that can no longer be read (cut short, as a save stopped midway leaves
    ''' it) costs no stored copy: the next start keeps every copy in the folder.
    ''' </summary>
    <Fact>
    Public Sub StoredCopiesOutliveAnUnreadableIndex()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Save")
            Dim Folder As String = Session.Environment(True).TimeMachinesPath
            Dim Index As String = Path.Combine(Folder, "FilesInfo.config")
            Dim Copies As String() = Directory.GetFiles(Folder).Where(Function(Copy) Copy <> Index).ToArray()
            Assert.NotEmpty(Copies)
            Fixture.CloseEditor()
            Session.Quit()
            File.WriteAllText(Index, File.ReadAllText(Index).Substring(0, 40))
            Fixture.Start()
            Assert.All(Copies, Sub(Copy) Assert.True(File.Exists(Copy), Copy))
        End Using
    End Sub

    ''' <summary>
    ''' Catalogue upgrade: an environment last upgraded by a version older than 1.1.6, its
    ''' catalogue in the nested folders of those versions, has the 1.1.6 structure step re-save
    ''' every catalogue part (here a component made and saved from the ribbon) through the
    ''' catalogue upgrade process; the project, system and library catalogues are left alone.
    ''' (Loading a whole 1.1 environment runs every later step too, which needs classes this
    ''' environment has not, so the step is run on the loaded environment.) The next start loads
    ''' the nested environment, flattens its folders and offers the part in its class catalogue.
    ''' </summary>
    <Fact>
    Public Sub CatalogueUpgradeResavesThePartsOfAnOlderEnvironment()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Fixture.ExplorerAnswers.Enqueue("Component")
            Fixture.Answers.Enqueue("M-100")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateNewComponent")
            Dim Part As VeltaNoWorkObject = Session.Children.List.OfType(Of VeltaNoWorkObject).Single(Function(Created) Created.DisplayedLabel = "M-100")
            Fixture.SelectInTree(Part)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Save")

            Dim Environment As VeltaNoEnvironment = Session.Environment(True)
            Dim Catalogue As String = Path.Combine(Environment.EnvironmentPath, "Catalogue")
            Directory.CreateDirectory(Path.Combine(Catalogue, "Root class", "Work field classes"))
            Directory.Move(Path.Combine(Catalogue, "Component"), Path.Combine(Catalogue, "Root class", "Work field classes", "Component"))
            Directory.Move(Path.Combine(Catalogue, "Library"), Path.Combine(Catalogue, "Root class", "Library"))
            Dim Written As Date = Date.Now.AddDays(-1)
            For Each CatalogueFile As String In Directory.GetFiles(Catalogue, "*", SearchOption.AllDirectories)
                File.SetLastWriteTime(CatalogueFile, Written)
            Next
            Environment.GetSettingByName("Last version upgrade").Value(True) = "1.1.0"
            Environment.V1_1_6_Upgrade()

            Assert.True(File.GetLastWriteTime(Path.Combine(Catalogue, "Root class", "Work field classes", "Component", "M-100.VeltaNoFile")) > Written)
            Assert.Equal(Written, File.GetLastWriteTime(Path.Combine(Catalogue, "Root class", "Library", "Symbol library.VeltaNoFile")))

            ' The next start loads the nested environment and moves each catalogue folder up under Catalogue.
            Dim Component As VeltaNoClass = Fixture.Restart().Environment(True).GetClassByName("Component")
            Assert.Equal(Path.Combine(Catalogue, "Component"), Component.Catalogue.Path)
            Assert.Contains("M-100", Component.Catalogue.ChildrenWorkObject.List.Cast(Of VeltaNoObject).Select(Function(Item) Item.DisplayedLabel))
        End Using
    End Sub

    ''' <summary>A new project, with sheets (A3) if asked, saved under a name through the ribbon's Save as.</summary>
    Private Shared Function SavedProject(Fixture As VeltaNoTestSession, Name As String, Optional Sheets As Integer = 0) As VeltaNoWorkObject
        Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
        For Sheet As Integer = 1 To Sheets
            Fixture.CreateSheet(Project)
        Next
        Fixture.SelectInTree(Project)
        Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.Folder, Name & ".VeltaNoFile"))
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SaveAs")
        ' Selected again later, the project's row shows the ribbon of a saved project.
        Fixture.SelectInTree(Fixture.Session)
        Return Project
    End Function

    ''' <summary>
    ''' A dialog handler that records the text of every message box the program shows and answers
    ''' Yes (a click on its Yes button) to the one whose text starts with YesTo.
    ''' </summary>
    Private Shared Function AnswerMessages(Messages As List(Of String), Optional YesTo As String = Nothing) As Func(Of Form, Boolean)
        Dim Seen As New HashSet(Of Form)
        Return Function(Shown As Form)
                   If TypeOf Shown IsNot GalveLix.VeltaNoMessageBox Then Return False
                   Dim Text As String = String.Join(" ", Shown.Controls.OfType(Of Label).Select(Function(Shown_) Shown_.Text))
                   If Seen.Add(Shown) Then Messages.Add(Text)
                   If YesTo Is Nothing OrElse Not Text.StartsWith(YesTo) Then Return False
                   ' A click on the box's Yes button, where its button tray draws it.
                   Dim Tray As GalveLix.VeltaNoButtonsTray = CType(GetType(GalveLix.VeltaNoMessageBox).GetField("_ButtonsTray", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Shown), GalveLix.VeltaNoButtonsTray)
                   Dim YesArea As Rectangle = Tray.Buttons.Single(Function(Button) Button.PromptID = "Yes").DisplayedArea
                   Dim Center As New Point(YesArea.X + YesArea.Width \ 2, YesArea.Y + YesArea.Height \ 2)
                   VeltaNoTestSession.Raise(Shown, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Center.X, Center.Y, 0))
                   VeltaNoTestSession.Raise(Shown, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, Center.X, Center.Y, 0))
                   Return True
               End Function
    End Function

    ''' <summary>The types of the entities of an ASCII DXF file's ENTITIES section (vertices and sequence ends left out).</summary>
    Private Shared Function DxfEntities(DxfFile As String) As String()
        Dim Lines As String() = File.ReadAllLines(DxfFile)
        Assert.Equal({"0", "SECTION"}, Lines.Take(2).Select(Function(Line) Line.Trim))
        Assert.Equal("EOF", Lines.Last().Trim)
        Dim Start As Integer = Array.IndexOf(Lines, "ENTITIES")
        Dim Entities As New List(Of String)
        For Index As Integer = Start + 1 To Lines.Length - 2 Step 2
            If Lines(Index).Trim <> "0" Then Continue For
            If Lines(Index + 1) = "ENDSEC" Then Exit For
            If Lines(Index + 1) <> "VERTEX" AndAlso Lines(Index + 1) <> "SEQEND" Then Entities.Add(Lines(Index + 1))
        Next
        Return Entities.ToArray()
    End Function

    ''' <summary>Clicks the check box of a row of the explorer's tree, as the mouse does.</summary>
    Private Shared Sub ClickCheckBox(Row As GalveLix.VeltaNoGridRow)
        Dim Area As Rectangle = CType(GetType(GalveLix.VeltaNoGridRowHeader).GetProperty("CheckBoxIconArea", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Row.RowHeader), Rectangle)
        CType(Row.RowHeader, VeltaNoInterfaces.IVeltaNoUIItem).SubHitTest(New Point(Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2), VeltaNoInterfaces.MouseActions.MouseUp, MouseButtons.Left)
    End Sub

    Private Shared ReadOnly DxfDrawing As String() = {
        "0", "SECTION", "2", "TABLES",
        "0", "LAYER", "2", "Walls", "62", "5",
        "0", "LAYER", "2", "Notes", "62", "1",
        "0", "ENDSEC",
        "0", "SECTION", "2", "ENTITIES",
        "0", "LINE", "8", "Walls", "10", "0", "20", "0", "11", "100", "21", "0",
        "0", "POLYLINE", "8", "Walls", "70", "1",
        "0", "VERTEX", "8", "Walls", "10", "0", "20", "0",
        "0", "VERTEX", "8", "Walls", "10", "100", "20", "0",
        "0", "VERTEX", "8", "Walls", "10", "100", "20", "60",
        "0", "SEQEND",
        "0", "CIRCLE", "8", "Walls", "10", "50", "20", "30", "40", "10",
        "0", "ARC", "8", "Walls", "10", "20", "20", "20", "40", "8", "50", "0", "51", "90",
        "0", "ELLIPSE", "8", "Walls", "10", "80", "20", "30", "11", "12", "21", "0", "40", "0.5",
        "0", "TEXT", "8", "Notes", "10", "10", "20", "50", "40", "3", "1", "Pump 1",
        "0", "TEXT", "8", "Walls", "10", "10", "20", "40", "40", "3", "1", "Room A",
        "0", "ENDSEC", "0", "EOF"}

    ''' <summary>A project with a PLC made from its ribbon, shown in the tree by the project's "All PLCs" query.</summary>
    Private Shared Function ProjectPLC(Fixture As VeltaNoTestSession) As VeltaNoPLC
        Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
        Fixture.SelectInTree(Project)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSubItem|PLC")
        Fixture.SelectInTree(Fixture.Session)
        Fixture.SelectInTree(Project)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|All PLCs")
        Return Project.ChildrenWorkObjects.List.OfType(Of VeltaNoPLC).Single()
    End Function

    ''' <summary>Writes the lines as Wiring.csv and clicks the PLC row's own "Import wiring" ribbon item.</summary>
    Private Shared Sub ImportWiring(Fixture As VeltaNoTestSession, PLC As VeltaNoPLC, ParamArray Lines As String())
        Dim Csv As String = Path.Combine(Fixture.Folder, "Wiring.csv")
        File.WriteAllLines(Csv, Lines)
        Fixture.SelectInTree(PLC)
        Fixture.FileAnswers.Enqueue(Csv)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ImportConnectivity")
    End Sub

    ''' <summary>
    ''' The rows of the PLC's "Wiring list" that the import shows (a grid, in a tab of its own whose
    ''' PLC row the user expands), as the "type:ID" their cells read.
    ''' </summary>
    Private Shared Function ImportedIOs(Fixture As VeltaNoTestSession) As String()
        Dim PLCRow As VeltaNoGridRow = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow
        PLCRow.SubRowsExpanded = True
        Dim WiringList As VeltaNoGridRowExecutedQuery = PLCRow.ExecutedQueries.Single(Function(Query) Query.SourceQuery.Name = "Wiring list")
        Return WiringList.Rows.Select(Function(Row) Row.GetCellFromValueHolderName("Type").Value & ":" & Row.GetCellFromValueHolderName("Name").Value).ToArray()
    End Function

End Class
