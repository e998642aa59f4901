Imports ElviNo

''' <summary>
''' Issue 9: session, environments, projects and systems, sheets, saving and reopening, run from
''' the editor behind the licence check as a user runs them (ribbon items, dialogs answered).
''' </summary>
Public Class SessionJobsTests

    Private Shared Function FileVersion(FilePath As String) As Integer
        Using Reader As New BinaryReader(File.OpenRead(FilePath))
            Return Reader.ReadInt32()
        End Using
    End Function

    Private Shared Function Sheets(Owner As VeltaNoWorkObject) As List(Of VeltaNoSheet)
        Return Owner.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).OrderBy(Function(Sheet) Sheet.WorkIDProperty.GetValue(Sheet, True)).ToList()
    End Function

    ''' <summary>A system with one sheet, saved as Pump in the System catalogue; returns its file.</summary>
    Private Shared Function SavedSystem(Fixture As VeltaNoTestSession) As String
        Fixture.SelectInTree(Fixture.Session)
        Dim Before As List(Of VeltaNoObject) = Fixture.Session.GetWorkObjects()
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSubItem|System")
        Dim NewSystem As VeltaNoWorkObject = Fixture.Session.GetWorkObjects().Cast(Of VeltaNoWorkObject).Single(Function(Created) Not Before.Contains(Created))
        Fixture.CreateSheet(NewSystem, "A4")
        Fixture.SelectInTree(NewSystem)
        Dim SystemFile As String = Path.Combine(Fixture.Session.Environment(True).GetClassByName("System").Catalogue.Path, "Pump.VeltaNoFile")
        Fixture.FileAnswers.Enqueue(SystemFile)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SaveAs")
        Return SystemFile
    End Function

    <Fact>
    Public Sub ProjectWithSheetsAndASystemIsSavedClosedAndOpenedAgain()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim SystemFile As String = SavedSystem(Fixture)
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Project, "A3")
            Fixture.CreateSheet(Project, "A4")
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(SystemFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddSystem")

            Dim SavedFile As String = Path.Combine(Fixture.Folder, "Alpha.VeltaNoFile")
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Assert.Equal(7, FileVersion(SavedFile))
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Close")
            Assert.DoesNotContain(Project, Session.GetProjects())

            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenProject")
            Dim Opened As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal("Alpha", Opened.DisplayedLabel)
            ' Sizes in the model's unit, hundredths of a millimetre.
            Assert.Equal({"1:A3:42000x29700", "2:A4:29700x21000"}, Sheets(Opened).Select(Function(Sheet) Sheet.WorkIDProperty.GetValue(Sheet, True) & ":" & Sheet.Class.Name & ":" & Sheet.Width & "x" & Sheet.Height))
            Assert.Single(Opened.ChildrenWorkObjects.List.OfType(Of VeltaNoSystem))
        End Using
    End Sub

    <Fact>
    Public Sub ProjectAndSystemConvertIntoEachOtherWithTheirSheets()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Project, "A3")
            Fixture.CreateSheet(Project, "A2")
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ConvertProjectToSystem")
            Dim Converted As VeltaNoSystem = Assert.Single(Session.GetWorkObjects().OfType(Of VeltaNoSystem))
            Assert.Empty(Session.GetProjects())
            Assert.Equal({"A3", "A2"}, Sheets(Converted).Select(Function(Sheet) Sheet.Class.Name))

            Fixture.SelectInTree(Converted)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ConvertSystemToProject")
            Dim Back As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Empty(Session.GetWorkObjects().OfType(Of VeltaNoSystem))
            Assert.Equal({"A3", "A2"}, Sheets(Back).Select(Function(Sheet) Sheet.Class.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ProjectFromATemplateIsANewCopyOfIt()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Template As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Template, "A3")
            Fixture.CreateSheet(Template, "A4")
            Fixture.SelectInTree(Template)
            Dim TemplateFile As String = Path.Combine(Template.Class.Catalogue.Path, "Template.VeltaNoFile")
            Fixture.FileAnswers.Enqueue(TemplateFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")

            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(TemplateFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateProjectFromTemplate")
            Dim Copy As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).Single(Function(Project) Project IsNot Template)
            Assert.NotEqual(Template.ObjectID, Copy.ObjectID)
            Assert.NotEqual("Template", Copy.DisplayedLabel)
            Assert.Equal({"A3", "A4"}, Sheets(Copy).Select(Function(Sheet) Sheet.Class.Name))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenOnQuitAndOpenedProjectsReopenAtTheNextStart()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Project, "A3")
            Fixture.SelectInTree(Project)
            Dim SavedFile As String = Path.Combine(Fixture.Folder, "Beta.VeltaNoFile")
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Session.GetSettingByName(VeltaNoObject.cstVeltaNoSettingsUnits)(True) = "in"

            Dim NextSession As VeltaNoSession = Fixture.Restart()
            Dim Written As New VeltaNoSessionSettings(Fixture.SettingsFile)
            Assert.Equal(SavedFile, Written.GetSettingValue(VeltaNoObject.cstVeltaNoSettingOpenedElements, ""))
            Assert.Equal(Fixture.EnvironmentsPath, Written.GetSettingValue(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentPathName, ""))
            Assert.Equal(VeltaNoTestSession.EnvironmentName, Written.GetSettingValue(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentName, ""))
            Assert.Equal("in", NextSession.Units)
            Dim Reopened As VeltaNoWorkObject = Assert.Single(NextSession.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal("Beta", Reopened.DisplayedLabel)
            Assert.Single(Sheets(Reopened))
        End Using
    End Sub

    Private Shared Function EnvironmentNames(Session As VeltaNoSession) As String()
        Return Session.GetEnvironments().Select(Function(Environment) Environment.DisplayedLabel).OrderBy(Function(Name) Name).ToArray()
    End Function

    <Fact>
    Public Sub EnvironmentsAreCreatedListedClosedOpenedAndDeleted()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ' The kernel's creation, as the installer's build makes the Standard Environment.
            Dim Second As VeltaNoEnvironment = Session.CreateEnvironment("Second environment")
            Assert.True(VeltaNoEnvironment.IsEnvironmentFolder(Path.Combine(Fixture.EnvironmentsPath, "Second environment"), False))
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Environments")
            Fixture.SelectInTree(Second)
            Assert.Equal({"Second environment", VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))

            Second.Close()
            Assert.Equal({VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.EnvironmentsPath, "Second environment"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEnvironment")
            Dim Opened As VeltaNoEnvironment = Session.GetEnvironments().Cast(Of VeltaNoEnvironment).Single(Function(Environment) Environment.DisplayedLabel = "Second environment")
            Assert.Equal(Path.Combine(Fixture.EnvironmentsPath, "Second environment"), Opened.EnvironmentPath)

            Assert.True(Opened.Delete(False))
            Assert.False(Directory.Exists(Path.Combine(Fixture.EnvironmentsPath, "Second environment")))
            Assert.Equal({VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))
        End Using
    End Sub

    <Fact>
    Public Sub FoldersThatAreNoEnvironmentAreRefused()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim NotAnEnvironment As String = Directory.CreateDirectory(Path.Combine(Fixture.Folder, "Not an environment")).FullName
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(NotAnEnvironment)
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEnvironment")
            Assert.Equal({VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))
            Assert.Contains(Fixture.ClosedWindows, Function(Window) Window.StartsWith("VeltaNoMessageBox"))

            ' An environments folder that is gone: the environment is not created.
            Session.CurrentEnvironmentsPath = Path.Combine(Fixture.Folder, "Missing")
            Assert.True(Session.CreateEnvironment("Third environment").CreationError)
            Assert.False(Directory.Exists(Path.Combine(Fixture.Folder, "Missing")))
        End Using
    End Sub

    <Fact>
    Public Sub SheetCreationIsUndoneAndRedone()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Project, "A3")
            Fixture.CreateSheet(Project, "A4")
            VeltaNoTestSession.RunRibbonFunction(Editor, "Undo")
            Assert.Equal({"A3"}, Sheets(Project).Select(Function(Sheet) Sheet.Class.Name))
            VeltaNoTestSession.RunRibbonFunction(Editor, "Redo")
            Assert.Equal({"A3", "A4"}, Sheets(Project).Select(Function(Sheet) Sheet.Class.Name))
        End Using
    End Sub

    <Fact>
    Public Sub AutoSaveSavesAChangedProject()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            Dim SavedFile As String = Path.Combine(Fixture.Folder, "Gamma.VeltaNoFile")
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Dim SizeBefore As Long = New FileInfo(SavedFile).Length
            Fixture.CreateSheet(Project, "A3")
            Assert.True(Project.ObjectHasChanged)

            ' The session's auto-save timer ticks, as every ten minutes.
            Dim TimerProperty As Reflection.PropertyInfo = GetType(VeltaNoSession).GetProperty("AutoSaveTimer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim AutoSaveTimer As Timer = CType(TimerProperty.GetValue(Session, Nothing), Timer)
            VeltaNoTestSession.Raise(AutoSaveTimer, "OnTick", EventArgs.Empty)
            Assert.False(Project.ObjectHasChanged)
            Assert.True(New FileInfo(SavedFile).Length > SizeBefore)
        End Using
    End Sub

End Class
