Imports ElviNo

''' <summary>
''' Issue 14: DWG/DXF export and import, wiring import, packages, time machine and restart, run
''' from the editor behind the licence check.
''' </summary>
Public Class ExchangeJobsTests

    ''' <summary>
    ''' Job 5: a saved project's previous file goes to the time machine; the Time machine ribbon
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

    ''' <summary>
    ''' Job 4: a saved project is packaged from its ribbon into a .VeltaNoPackage (the zipped
    ''' package environment with PackageInfo.txt and the project in its catalogue); opened, the
    ''' package becomes an environment of its own whose project is read-only (a paste into it is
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
            Fixture.SelectInTree(Packaged.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).Single())
            VeltaNoTestSession.RunRibbonFunction(Editor, "Delete")
            Assert.Contains("Alpha is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", Messages)

            Fixture.SelectInTree(Packaged)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportPackage")
            Assert.Contains("Package successfully imported.", Messages)
            Assert.True(File.Exists(Path.Combine(Session.Environment(True).EnvironmentPath, "Catalogue", "Project", "Alpha.VeltaNoFile")))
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

    <Fact>
    Public Sub ScratchExport()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha", Sheets:=2)
            Dim Sheets = Project.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).ToList()
            Try
                Dim Sheet = Sheets(0)
                Dim P As New VeltaNoPolylineObject(Sheet, "Polyline", New List(Of Point) From {New Point(2000, 2000), New Point(3000, 0), New Point(3000, 2000)})
                Console.Error.WriteLine("after poly: " & Sheet.Children.Count & " deleted=" & P.IsDeleted & " removed=" & P.IsRemoved & " links=" & P.Parents.Count)
                Dim L As New VeltaNoLineSegmentObject(Sheet, New Point(1000, 1000), New Point(5000, 0))
                Console.Error.WriteLine("after line: " & Sheet.Children.Count & " deleted=" & L.IsDeleted)
                Dim L3 As New VeltaNoLineSegmentObject(Sheet, New Point(1000, 1000), New Point(5000, 0))
                Console.Error.WriteLine("after line: " & Sheet.Children.Count & " deleted=" & L3.IsDeleted)
                Dim C As New VeltaNoCircleRadiusObject(Sheet, New Point(8000, 8000), New Point(1000, 0))
                Dim A As New VeltaNoArcObject(Sheet, New Point(12000, 8000), New Point(1000, 1000), New Point(2000, 0))
                Dim E As New VeltaNoEllipseObject(Sheet, New Point(15000, 8000), New Point(4000, 2000))
                Dim T As New VeltaNoTextObject(Sheet, "Hello DXF", New Point(2000, 12000))
                Dim F As New VeltaNoPolylineObject(Sheet, "Polyline", New List(Of Point) From {New Point(20000, 2000), New Point(3000, 0), New Point(0, 3000)})
                F.Closed = True
                Console.Error.WriteLine("objects: " & Sheet.ChildrenGraphicalObjects.Count)
                For Each O As VeltaNoObject In New VeltaNoObject() {L, P, C, A, E, T, F}
                    Console.Error.WriteLine(O.GetType.Name & " err=" & O.CreationError & " parent=" & If(O.Parent Is Nothing, "-", O.Parent.GetType.Name))
                Next
                Console.Error.WriteLine("children: " & String.Join(",", Sheet.Children.List.Cast(Of Object).Select(Function(X) X.GetType.Name)))
                Dim L2 As New VeltaNoLineSegmentObject(Sheets(1), New Point(500, 500), New Point(2000, 2000))
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
            End Try
            Fixture.SelectInTree(Session)
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExportWorkObjectToDXF")
            Console.Error.WriteLine("msgs: " & String.Join(" | ", Messages))
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            For Each D In Directory.GetFileSystemEntries(Fixture.Folder, "*", SearchOption.AllDirectories)
                If D.Contains("Environments") Then Continue For
                Console.Error.WriteLine("F " & D)
                If D.EndsWith("Alpha_1 - .dxf") Then File.Copy(D, "/tmp/j14/sheet1.dxf", True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Job 2: the editor's DWG/DXF import reads a DXF file chosen in the open dialog, shows its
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
            Assert.Equal("Error attempting to read the file FilePath.", Messages(1))
            Assert.Equal(0, Session.Children.List.OfType(Of VeltaNoGraphicalBlock).Count)
        End Using
    End Sub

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

    Shared Sub Dump(R As GalveLix.VeltaNoGridRow, Indent As String)
        Console.Error.WriteLine(Indent & "row " & If(R.SourceVeltaNoObject Is Nothing, "-", R.SourceVeltaNoObject.GetType.Name & " " & R.SourceVeltaNoObject.DisplayedLabel) & " q=" & R.ExecutedQueries.Count)
        If R.ExecutedQueries.Count > 0 Then R.SubRowsExpanded = True
        For Each EQ In R.ExecutedQueries
            Console.Error.WriteLine(Indent & " query rows=" & EQ.Rows.Count)
            For Each SR In EQ.Rows : Dump(SR, Indent & "  ") : Next
        Next
    End Sub
    Shared Seen As New HashSet(Of Form)
    Shared Function ShowText(F As Form) As Boolean
        Dim Text = String.Join(" / ", F.Controls.OfType(Of Label).Select(Function(L) L.Text))
        If Seen.Add(F) Then Console.Error.WriteLine("form " & F.GetType.Name & ": " & Text)
        If Text.Contains("Are you sure you wish to restore") Then
            VeltaNoTestSession.Raise(F, "OnKeyDown", New KeyEventArgs(Keys.Enter))
            Return True
        End If
        Dim X = TryCast(F, GalveLix.VeltaNoExplorerForm)
        If X IsNot Nothing AndAlso X.MainView.TreeView.RootRow.ExecutedQueries.Count = 0 Then VeltaNoTestSession.RunRibbonFunction(X, "ExecuteQuery|Stored files")
        If X IsNot Nothing Then Dump(X.MainView.TreeView.RootRow, "")
        If X IsNot Nothing Then Console.Error.WriteLine("sel: " & String.Join(",", X.SelectedVeltaNoUIItems.InnerList.Cast(Of Object).Select(Function(I) I.GetType.Name & ":" & If(I.SourceVeltaNoObject Is Nothing, "-", I.SourceVeltaNoObject.GetType.Name))))
        If X IsNot Nothing AndAlso X.SelectedVeltaNoUIItems.Count > 0 AndAlso TypeOf X.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject Is VeltaNoTimeMachineStoredFile Then
            Try
                Dim T = X.GetRibbonTemplate()
                Console.Error.WriteLine("template ok " & (T.GetRibbonItemByFunctionCall("ValidateSelection") IsNot Nothing))
                Dim I = X.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ValidateSelection")
                Console.Error.WriteLine("form ribbon has it " & (I IsNot Nothing))
                If I IsNot Nothing Then I.IconOrMenuClicked()
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
            End Try
        End If
        Return False
    End Function

End Class
