' Runs whole user jobs through the editor and checks the model they leave behind: saving, closing
' and reopening a project with its sheets and a system, converting between project and system,
' making a project from a template, restarting with written settings, the first-start quick setup,
' environments, sheet numbering and sizes, library title blocks, undo and redo, external wires and
' auto-save. Each test starts a fresh VeltaNoTestSession and opens the editor before anything
' else. Answers for file pickers, message boxes, explorers and dialog handlers are queued or set
' on the fixture before the ribbon function that shows the window runs. The helpers (FileVersion,
' Sheets, SavedSystem, FillQuickSetup, EnvironmentNames) are shared by several tests, and Sheets
' fixes the order in which sheet lists are compared.
Imports ElviNo

''' <summary>
''' Session, environments, projects and systems, sheets, saving and reopening, run from
''' the editor behind the licence check as a user runs them (ribbon items, dialogs answered).
''' </summary>
Public Class SessionJobsTests

    ''' <summary>
    ''' Reads the first four bytes of a saved file as a little-endian Int32. The Using closes the
    ''' reader and its stream, so later saves of the same file are not blocked by an open handle.
    ''' </summary>
    Private Shared Function FileVersion(FilePath As String) As Integer
        Using Reader As New BinaryReader(File.OpenRead(FilePath))
            Return Reader.ReadInt32()
        End Using
    End Function

    ''' <summary>
    ''' Orders by work ID so that sheet assertions follow the numbering given at creation rather
    ''' than the order of the child list.
    ''' </summary>
    Private Shared Function Sheets(Owner As VeltaNoWorkObject) As List(Of VeltaNoSheet)
        Return Owner.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).OrderBy(Function(Sheet) Sheet.WorkIDProperty.GetValue(Sheet, True)).ToList()
    End Function

    ''' <summary>A system with one sheet, saved as Pump in the System catalogue; returns its file.</summary>
    Private Shared Function SavedSystem(Fixture As VeltaNoTestSession) As String
        ' The session is selected so that CreateSubItem|System adds the system at session level.
        ' The work objects listed beforehand let the new system be found as the one object not
        ' among them, and Single fails the test if the call created none or several.
        Fixture.SelectInTree(Fixture.Session)
        Dim Before As List(Of VeltaNoObject) = Fixture.Session.GetWorkObjects()
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSubItem|System")
        Dim NewSystem As VeltaNoWorkObject = Fixture.Session.GetWorkObjects().Cast(Of VeltaNoWorkObject).Single(Function(Created) Not Before.Contains(Created))
        Fixture.CreateSheet(NewSystem, "A4")
        Fixture.SelectInTree(NewSystem)
        ' The file goes in the catalogue folder of the environment's System class. Callers later
        ' give this same path to AddSystem and also cut it short, so the path is returned. It is
        ' queued as the save dialog's answer before SaveAs runs.
        Dim SystemFile As String = Path.Combine(Fixture.Session.Environment(True).GetClassByName("System").Catalogue.Path, "Pump.VeltaNoFile")
        Fixture.FileAnswers.Enqueue(SystemFile)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SaveAs")
        Return SystemFile
    End Function

    ''' <summary>
    ''' Round trip of a project: saved with two sheets, given the system and saved again, changed
    ''' and closed without saving, reopened, then reopened again after the system's file is halved.
    ''' SavedSystem runs first because AddSystem needs the Pump file to exist already.
    ''' </summary>
    <Fact>
    Public Sub ProjectWithSheetsAndASystemIsSavedClosedAndOpenedAgain()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim SystemFile As String = SavedSystem(Fixture)
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Project, "A3")
            Fixture.CreateSheet(Project, "A4")
            Dim SavedFile As String = Path.Combine(Fixture.Folder, "Alpha.VeltaNoFile")
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            ' The integer at the start of the freshly written file must equal 7, as FileVersion
            ' reads it.
            Assert.Equal(7, FileVersion(SavedFile))
            ' The system added after, then saved under the same file.
            Fixture.SelectInTree(Project)
            ' AddSystem asks for a file and gets the Pump system saved earlier. The plain Save
            ' that follows writes to the path the project already has from SaveAs, so no file
            ' answer is queued for it.
            Fixture.FileAnswers.Enqueue(SystemFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "AddSystem")
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Save")
            ' Then changed, and closed answering No to saving: the change is not in the file.
            Fixture.CreateSheet(Project, "A2")
            ' The save question on closing is answered No, so the A2 sheet added just before is
            ' dropped. The closed-window log records the box together with the answer given.
            Fixture.MessageAnswers.Enqueue("No")
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Close")
            Assert.Contains("VeltaNoMessageBox: No", Fixture.ClosedWindows)
            ' (Not Assert.DoesNotContain: xunit's report of a project's properties overflows the stack.)
            Assert.False(Session.GetProjects().Contains(Project))

            ' Opening needs the session selected and the saved path queued. A single project
            ' afterwards shows that the close removed the earlier instance.
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenProject")
            Dim Opened As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal("Alpha", Opened.DisplayedLabel)
            ' Sizes in the model's unit, hundredths of a millimetre.
            Assert.Equal({"1:A3:42000x29700", "2:A4:29700x21000"}, Sheets(Opened).Select(Function(Sheet) Sheet.WorkIDProperty.GetValue(Sheet, True) & ":" & Sheet.Class.Name & ":" & Sheet.Width & "x" & Sheet.Height))
            ' One system comes back with the project, because it was added before the plain Save
            ' and not after it.
            Assert.Single(Opened.ChildrenWorkObjects.List.OfType(Of VeltaNoSystem))
            ' A saved view state whose tab names an object where a query belongs fails to restore;
            ' refreshing is not left suspended.
            Opened.UIStateWhenLastClosed = vbNewLine & Opened.HierarchicalPathByString & ";" & Opened.HierarchicalPathByString
            ' The state set above is a newline followed by the project's path twice, joined by a
            ' semicolon. Restoring it may throw, so Record.Exception absorbs any exception. The
            ' checks that follow only require that refresh suspension and automatic view opening
            ' are switched off again.
            Record.Exception(Sub() Editor.SetUIStatsForWorkObject(Opened))
            Assert.False(Session.SuspendRefresh)
            Assert.False(Editor.IsAutomaticallyOpeningViews)

            ' Closed, and its system's file cut short: the project opens again with its sheets but
            ' without the system, and what was read of that file is deleted.
            Fixture.MessageAnswers.Enqueue("No")
            ' The No queued just above answers any save question raised by this close, before the
            ' system file is altered.
            Fixture.SelectInTree(Opened)
            VeltaNoTestSession.RunRibbonFunction(Editor, "Close")
            Dim SystemBytes As Byte() = File.ReadAllBytes(SystemFile)
            ' Only the first half of the bytes is written back. The division is integer division,
            ' so an odd length rounds down, for example 1001 bytes become 500.
            File.WriteAllBytes(SystemFile, SystemBytes.Take(SystemBytes.Length \ 2).ToArray())
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(SavedFile)
            ' The same project file is opened again, but its system now points at the truncated
            ' Pump file.
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenProject")
            Dim CutShort As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal(2, Sheets(CutShort).Count)
            Assert.Empty(CutShort.ChildrenWorkObjects.List.OfType(Of VeltaNoSystem))
            ' Objects read from the truncated file are found by the path they were loaded from.
            ' There must be at least one, and none of them may be left undeleted.
            Dim ReadOfSystem As List(Of VeltaNoObject) = CutShort.RootObjectList.List.OfType(Of VeltaNoObject).Where(Function(Read) Read.FullFilePathOnLoad.EndsWith("Pump.VeltaNoFile")).ToList()
            Assert.NotEmpty(ReadOfSystem)
            Assert.Equal(0, ReadOfSystem.Where(Function(Read) Not Read.IsDeleted).Count())
        End Using
    End Sub

    ''' <summary>
    ''' Conversion in both directions: after each step the other kind of object is gone from the
    ''' session, and the sheets keep their size classes in work-ID order.
    ''' </summary>
    <Fact>
    Public Sub ProjectAndSystemConvertIntoEachOtherWithTheirSheets()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.CreateSheet(Project, "A3")
            Fixture.CreateSheet(Project, "A2")
            Fixture.SelectInTree(Project)
            ' The project must be the selection for the conversion to act on it.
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

    ''' <summary>
    ''' A project saved into its own class's catalogue folder serves as the template.
    ''' CreateProjectFromTemplate, given that same file, must produce a second project with another
    ''' object ID and label but the same sheet sizes.
    ''' </summary>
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
            ' The copy is found as the one project that is not the template, which also shows the
            ' template stays open beside it.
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
            ' The units setting is changed after the save, so only the settings file can carry it
            ' into the next session.
            Session.GetSettingByName(VeltaNoObject.cstVeltaNoSettingsUnits)(True) = "in"

            ' Restart ends this session and starts another. The settings file is then read on its
            ' own with VeltaNoSessionSettings, and each lookup falls back to an empty string when
            ' the setting is absent.
            Dim NextSession As VeltaNoSession = Fixture.Restart()
            Dim Written As New VeltaNoSessionSettings(Fixture.SettingsFile)
            Assert.Equal(SavedFile, Written.GetSettingValue(VeltaNoObject.cstVeltaNoSettingOpenedElements, ""))
            Assert.Equal(Fixture.EnvironmentsPath, Written.GetSettingValue(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentPathName, ""))
            Assert.Equal(VeltaNoTestSession.EnvironmentName, Written.GetSettingValue(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentName, ""))
            Assert.Equal("in", NextSession.Units)
            ' The project open at the restart comes back from the opened-elements setting, with
            ' the one sheet it was saved with.
            Dim Reopened As VeltaNoWorkObject = Assert.Single(NextSession.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal("Beta", Reopened.DisplayedLabel)
            Assert.Single(Sheets(Reopened))
        End Using
    End Sub

    ''' <summary>
    ''' Answers the quick setup as a user clicks through it: Australian/NZ symbols, rung numbering,
    ''' the company details typed in and a logo picked by double-clicking the logo box.
    ''' </summary>
    Private Shared Function FillQuickSetup(Fixture As VeltaNoTestSession, Form As GalveLix.VeltaNoQuickSetupForm, LogoFile As String) As Boolean
        ' The form's parts: its fields, or the properties VB makes of its WithEvents fields.
        Dim Part = Function(Name As String) As Object
                       ' Only non-public instance members are searched. If a name matches neither
                       ' a field nor a property, GetProperty returns Nothing and the GetValue call
                       ' throws, so the test fails at that step.
                       Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
                       Dim Field As Reflection.FieldInfo = Form.GetType.GetField(Name, Flags)
                       If Field IsNot Nothing Then Return Field.GetValue(Form)
                       Return Form.GetType.GetProperty(Name, Flags).GetValue(Form, Nothing)
                   End Function
        ' A press is a left-button OnMouseDown at (5, 5) raised directly on the control.
        Dim Press = Sub(Target As Object) VeltaNoTestSession.Raise(Target, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        ' The order follows the pages. Next leaves the first page, the symbol standard is picked,
        ' Next, rung numbering is picked, Next, then the details page is filled; the last two Next
        ' presses finish the remaining pages.
        Press(Part("_NextButton"))
        Press(Part("_AusButton"))
        Press(Part("_NextButton"))
        Press(Part("_RungNumberingButton"))
        Press(Part("_NextButton"))
        ' The details are set through each text box's Text property, as typing would leave them.
        CType(Part("_CompanyNameTextBox"), GalveLix.VeltaNoQuickSetupTextBox).Text = "Acme Controls"
        CType(Part("_StreetAddressTextBox"), GalveLix.VeltaNoQuickSetupTextBox).Text = "12 Relay Road"
        CType(Part("_CityTextBox"), GalveLix.VeltaNoQuickSetupTextBox).Text = "Perth"
        CType(Part("_EmailTextBox"), GalveLix.VeltaNoQuickSetupTextBox).Text = "office@acme.example"
        CType(Part("_PhoneNumberTextBox"), GalveLix.VeltaNoQuickSetupTextBox).Text = "555 0100"
        ' Double-clicking the logo box opens a file picker, so its answer must be queued before
        ' the event is raised.
        Fixture.FileAnswers.Enqueue(LogoFile)
        VeltaNoTestSession.Raise(Part("_LogoSelector"), "OnDoubleClick", EventArgs.Empty)
        Press(Part("_NextButton"))
        Press(Part("_NextButton"))
        ' True tells the fixture's dialog handler that the form was dealt with.
        Return True
    End Function

    <Fact>
    Public Sub FirstStartShowsTheQuickSetupWhoseChoicesGoIntoTheEnvironment()
        Using Fixture As New VeltaNoTestSession(FirstStart:=True)
            Dim LogoFile As String = Path.Combine(Fixture.Folder, "Acme.png")
            ' A 64 x 32 red image, so the saved logo shows where the colour lands after scaling.
            Using Logo As New Bitmap(64, 32)
                Graphics.FromImage(Logo).Clear(Color.Red)
                Logo.Save(LogoFile, Imaging.ImageFormat.Png)
            End Using
            Dim Answered As Boolean = False
            ' Only the first quick setup form is filled. Answered keeps a later showing from being
            ' filled again, and any other window gets False so the fixture deals with it.
            Fixture.DialogHandler = Function(Form)
                                        If Answered OrElse TypeOf Form IsNot GalveLix.VeltaNoQuickSetupForm Then Return False
                                        Answered = True
                                        Return FillQuickSetup(Fixture, CType(Form, GalveLix.VeltaNoQuickSetupForm), LogoFile)
                                    End Function
            Dim Session As VeltaNoSession = Fixture.Start()
            Assert.True(Session.FirstStartUp)
            ' A title block in the library to be picked, whose coordinates the numbering sets.
            Dim AusLibrary As VeltaNoLibrary = Session.Environment(True).GetLibraryByName("Aus Symbol library")
            Dim SheetFolder As VeltaNoLibraryClassFolder = AusLibrary.GetOrCreateSpecificLibraryClass(Session.Environment(True).GetClassByName("Sheet"))
            ' The title block is put in the library before the editor opens. The A3 default title
            ' block checked below must then have UseLineNumbers set by the numbering choice.
            Dim LibraryTitleBlock As New VeltaNoTitleBlock(SheetFolder, New List(Of VeltaNoGraphicalObject) From {New VeltaNoTextObject(SheetFolder, "Title", New Point(0, 0))}, Nothing, "Title Block")
            Dim Editor = Fixture.OpenEditor()

            ' The setup ran while the editor opened; its choices are read back from the session
            ' and its environment.
            Assert.True(Answered)
            Dim Environment As VeltaNoEnvironment = Session.Environment(True)
            Assert.Equal("Aus Symbol library", Session.DefaultLibrary)
            Assert.Equal({"Acme Controls", "12 Relay Road", "Perth", "office@acme.example", "555 0100"}, {Environment.CompanyName, Environment.StreetAddress, Environment.City, Environment.EmailAddress, Environment.PhoneNumber})
            Dim Library As VeltaNoLibrary = Environment.GetDefaultLibrary()
            ' Choosing rung numbering selects the rung-based formats for components and for wires
            ' (the Control class).
            Assert.Equal("Component by rung numbering format", Library.GetNumberingFormatForClass(Environment.GetClassByName("Component")).Name)
            Assert.Equal("Wire by rung numbering format", Library.GetNumberingFormatForClass(Environment.GetClassByName("Control")).Name)
            Assert.True(Assert.Single(Library.DefaultTitleBlocks(Environment.GetClassByName("A3")).List.Cast(Of VeltaNoTitleBlock)).UseLineNumbers)
            ' The picked logo is stored as Logo.png in the environment's Images folder.
            Using SavedLogo As New Bitmap(Path.Combine(Environment.EnvironmentPath, "Images", "Logo.png"))
                ' Scaled into a 300 x 300 square, centred: the 64 x 32 logo takes its middle band.
                Assert.Equal(New Size(300, 300), SavedLogo.Size)
                ' Worked numbers: 64 x 32 scaled to a width of 300 gives a height of 150, centred
                ' from row 75 to 225. So (150, 150) is red and (150, 10) lies in the transparent
                ' band above.
                Assert.Equal(Color.Red.ToArgb, SavedLogo.GetPixel(150, 150).ToArgb)
                Assert.Equal(0, SavedLogo.GetPixel(150, 10).A)
            End Using
            ' Then the welcome form, as at every start while it is asked for.
            Assert.Contains(Fixture.ClosedWindows, Function(Window) Window.StartsWith("VeltaNoWelcomeForm"))

            ' Run again from the ribbon and closed: the setup goes on when asked to, then is cancelled
            ' and nothing changes. A setup left disabled (it would not close) is noted, then enabled.
            Dim LeftDisabled As Boolean = False
            Dim Question As Label = Nothing
            Fixture.DialogHandler = Function(Form)
                                        ' A quick setup form that arrives disabled is recorded and
                                        ' re-enabled so the run can go on. The assertion after the
                                        ' run requires that this never happens.
                                        If TypeOf Form Is GalveLix.VeltaNoQuickSetupForm AndAlso Not Form.Enabled Then LeftDisabled = True : Form.Enabled = True
                                        ' The message box's single label is kept so its height can
                                        ' be checked after the run.
                                        If TypeOf Form Is GalveLix.VeltaNoQuickSetupMessageBox Then Question = Form.Controls.OfType(Of Label).Single()
                                        Return False
                                    End Function
            ' The two answers are used in order. The first close question continues the setup, and
            ' the next one ends it with the current settings, so nothing from this run is applied.
            Fixture.MessageAnswers.Enqueue("Continue setup")
            Fixture.MessageAnswers.Enqueue("Run VeltaNo using current settings")
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "RunQuickSetup")
            Assert.Contains("VeltaNoQuickSetupMessageBox: Continue setup", Fixture.ClosedWindows)
            Assert.False(LeftDisabled)
            ' Its question shows every line: the label holds its text wrapped at the label's width.
            Assert.InRange(Question.Height, TextRenderer.MeasureText(Question.Text, Question.Font, New Size(Question.Width, 0), TextFormatFlags.WordBreak).Height, 500)
            ' The setup form itself was closed, and the default library and company name still
            ' hold the values from the first run.
            Assert.Contains(Fixture.ClosedWindows, Function(Window) Window.StartsWith("VeltaNoQuickSetupForm"))
            Assert.Equal("Aus Symbol library", Session.DefaultLibrary)
            Assert.Equal("Acme Controls", Environment.CompanyName)
        End Using
    End Sub

    ''' <summary>
    ''' The environments' displayed labels, sorted, so assertions do not depend on the order in
    ''' which environments were opened.
    ''' </summary>
    Private Shared Function EnvironmentNames(Session As VeltaNoSession) As String()
        Return Session.GetEnvironments().Select(Function(Environment) Environment.DisplayedLabel).OrderBy(Function(Name) Name).ToArray()
    End Function

    <Fact>
    Public Sub IecChosenInTheQuickSetupStaysWhenTheUserGoesOnAfterAskingToClose()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Turn As Integer = 0
            ' IEC is chosen, closing is asked and "Continue setup" answered, then the user goes on
            ' to the end; a setup that cannot go on is left with "Run VeltaNo using current settings".
            Fixture.DialogHandler = Function(Form)
                                        ' Only quick setup forms are handled, and Turn counts how
                                        ' many times one has been shown.
                                        If TypeOf Form IsNot GalveLix.VeltaNoQuickSetupForm Then Return False
                                        ' Members are looked up only as properties here, the form
                                        ' VB gives to WithEvents fields.
                                        Dim Press = Sub(Name As String) VeltaNoTestSession.Raise(Form.GetType.GetProperty(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Form, Nothing), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                        Turn += 1
                                        ' First showing: move past the first page and choose IEC.
                                        ' Returning False hands the form back, and the queued
                                        ' Continue setup answer brings it up again.
                                        If Turn = 1 Then Press("_NextButton") : Press("_IECButton") : Return False
                                        ' A third or later showing is left alone, and the second
                                        ' queued answer ends the setup.
                                        If Turn > 2 Then Return False
                                        ' Second showing: three Next presses reach the end, and
                                        ' True marks the form as handled.
                                        Press("_NextButton") : Press("_NextButton") : Press("_NextButton")
                                        Return True
                                    End Function
            Fixture.MessageAnswers.Enqueue("Continue setup")
            Fixture.MessageAnswers.Enqueue("Run VeltaNo using current settings")
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "RunQuickSetup")
            ' The IEC choice made before the close question is still the default library.
            Assert.Equal("IEC Symbol library", Session.DefaultLibrary)
        End Using
    End Sub

    <Fact>
    Public Sub EnvironmentsAreCreatedListedClosedOpenedAndDeleted()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            ' The kernel's creation, as the installer's build makes the Standard Environment.
            Dim Second As VeltaNoEnvironment = Session.CreateEnvironment("Second environment")
            ' The new environment's folder must exist under the fixture's environments path and be
            ' recognised as an environment folder.
            Assert.True(VeltaNoEnvironment.IsEnvironmentFolder(Path.Combine(Fixture.EnvironmentsPath, "Second environment"), False))
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Environments")
            Fixture.SelectInTree(Second)
            ' Both environments are listed and compared as a sorted array.
            Assert.Equal({"Second environment", VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))

            ' Close only removes the environment from the session. Its folder stays, which is what
            ' lets OpenEnvironment load it again from the same path.
            Second.Close()
            Assert.Equal({VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.EnvironmentsPath, "Second environment"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEnvironment")
            Dim Opened As VeltaNoEnvironment = Session.GetEnvironments().Cast(Of VeltaNoEnvironment).Single(Function(Environment) Environment.DisplayedLabel = "Second environment")
            Assert.Equal(Path.Combine(Fixture.EnvironmentsPath, "Second environment"), Opened.EnvironmentPath)

            ' Delete returns True on success and removes the folder on disk as well as the entry
            ' in the session's list.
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
            ' An empty folder made by the test is offered to OpenEnvironment. It must be refused
            ' with a message box, and the list of environments must stay unchanged.
            Dim NotAnEnvironment As String = Directory.CreateDirectory(Path.Combine(Fixture.Folder, "Not an environment")).FullName
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(NotAnEnvironment)
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenEnvironment")
            Assert.Equal({VeltaNoTestSession.EnvironmentName}, EnvironmentNames(Session))
            Assert.Contains(Fixture.ClosedWindows, Function(Window) Window.StartsWith("VeltaNoMessageBox"))

            ' An environments folder that is gone: the environment is not created. Its message box is
            ' made while another browser goes away (as the collector finalizes an earlier box's).
            Using Other As New Timer With {.Interval = 1}
                ' Each tick creates and disposes a WebBrowser control. With a one-millisecond
                ' interval, ticks fire whenever the message loop runs, including while the path
                ' change below shows its message box.
                AddHandler Other.Tick, Sub() Call New WebBrowser().Dispose()
                Other.Start()
                ' The session is pointed at a folder that does not exist. The Using then disposes
                ' the timer, which stops the ticks.
                Session.CurrentEnvironmentsPath = Path.Combine(Fixture.Folder, "Missing")
            End Using
            ' Creating an environment there reports CreationError, and the missing folder is not
            ' created as a side effect.
            Assert.True(Session.CreateEnvironment("Third environment").CreationError)
            Assert.False(Directory.Exists(Path.Combine(Fixture.Folder, "Missing")))
        End Using
    End Sub

    <Fact>
    Public Sub SheetsAreNumberedAndTheSelectedOnesTakeTheSheetSizeChosen()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim First As VeltaNoSheet = Fixture.CreateSheet(Project, "A3")
            Dim Second As VeltaNoSheet = Fixture.CreateSheet(Project, "A4")
            Dim Third As VeltaNoSheet = Fixture.CreateSheet(Project, "A4")
            ' Work IDs follow creation order, 1, 2 and 3, whatever the sheet size.
            Assert.Equal({"1", "2", "3"}, Sheets(Project).Select(Function(Sheet) Sheet.WorkIDProperty.GetValue(Sheet, True)))

            ' The project's sheets shown in the tree, the first two selected; the environment's
            ' sheet sizes are offered.
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Sheets")
            ' The sheets' tabs closed first (the tab tray's menu, Close all): a row whose sheet has a
            ' tab open activates that tab, whose sheet then takes the selection.
            Editor.MainEditorContainer.ViewTray.ViewTabTray.MenuIcon.ContextMenu.Items("Close all").PerformClick()
            ' Only the first two sheets are selected, and A2 is queued for the size explorer. The
            ' third sheet must keep A4.
            Fixture.SelectRows(Editor.MainView, First, Second)
            Fixture.ExplorerAnswers.Enqueue("A2")
            VeltaNoTestSession.RunRibbonFunction(Editor, "ChangeSheetSize")
            ' Sizes are in hundredths of a millimetre: A2 is 594 by 420 mm, giving 59400 by 42000,
            ' width first like the A3 and A4 sizes.
            Assert.Equal({"A2:59400x42000", "A2:59400x42000", "A4:29700x21000"}, {First, Second, Third}.Select(Function(Sheet) Sheet.Class.Name & ":" & Sheet.Width & "x" & Sheet.Height))
        End Using
    End Sub

    <Fact>
    Public Sub NewSheetsGetTheLibraryTitleBlockFilledFromTheProjectAndTheEnvironment()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Environment As VeltaNoEnvironment = Session.Environment(True)
            ' The company is set before any sheet exists, so the title block's environment query
            ' has a value to show.
            Environment.CompanyName = "Acme Controls"
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            ' The project is saved as Delta, and that becomes the name the title block's project
            ' query returns.
            Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.Folder, "Delta.VeltaNoFile"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            ' The user's title block, drawn on a sheet as a block of texts at two points querying the
            ' project's name and the environment's company, then pasted into the default library's
            ' sheet folder and placed lower left.
            Dim Draft As VeltaNoSheet = Fixture.CreateSheet(Project, "A3")
            ' Two query texts at (1000, 2000) and (8000, 500) are grouped into a Title Block on
            ' the draft sheet. Copy followed by the folder's Paste below then brings a copy into
            ' the library.
            Dim Fields As New List(Of VeltaNoGraphicalObject) From {New VeltaNoTextObject(Draft, "<r:GetProject.Name>", New Point(1000, 2000), 1000), New VeltaNoTextObject(Draft, "<r:GetEnvironment.Company name>", New Point(8000, 500), 1000)}
            VeltaNoGraphicalBlock.CreateBlock(Draft, Fields, Draft, Environment.GetClassByName("Title Block")).Copy(True, False)
            Dim Folder As VeltaNoLibraryClassFolder = Environment.GetDefaultLibrary().GetOrCreateSpecificLibraryClass(Environment.GetClassByName("Sheet"))
            Dim LibraryTitleBlock As VeltaNoTitleBlock = CType(Folder.Paste()(0), VeltaNoTitleBlock)
            LibraryTitleBlock.DefaultTitleBlockPosition = VeltaNoTitleBlock.DefaultTitleBlockPositions.LowerLeft

            For Each Sheet As VeltaNoSheet In {Fixture.CreateSheet(Project, "A3"), Fixture.CreateSheet(Project, "A4")}
                ' Each new sheet must get its own copy, not the library block itself. Positions
                ' are stored relative to the first text: 8000 - 1000 = 7000 across and 500 - 2000
                ' = -1500 down.
                Assert.NotSame(LibraryTitleBlock, Sheet.TitleBlock)
                ' Filled, and where they were drawn relative to the first text.
                Assert.Equal({"Delta@0,0", "Acme Controls@7000,-1500"}, Sheet.TitleBlock.Children.List.OfType(Of VeltaNoTextObject).Take(2).Select(Function(Text) Text.Value & "@" & Text.StoredPosition.X & "," & Text.StoredPosition.Y))
                ' Lower left is checked loosely: both coordinates must lie under a tenth of the
                ' sheet's size, which for A3 is 4200 by 2970.
                Assert.True(Sheet.TitleBlock.StoredPosition.X < Sheet.Width \ 10 AndAlso Sheet.TitleBlock.StoredPosition.Y < Sheet.Height \ 10)
            Next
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
            ' Nothing undone yet: a redo does nothing.
            Session.Redo()
            ' With nothing undone yet, Redo has nothing to replay and both sheets remain.
            Assert.Equal({"A3", "A4"}, Sheets(Project).Select(Function(Sheet) Sheet.Class.Name))
            ' Undo removes only the last sheet created.
            VeltaNoTestSession.RunRibbonFunction(Editor, "Undo")
            Assert.Equal({"A3"}, Sheets(Project).Select(Function(Sheet) Sheet.Class.Name))
            VeltaNoTestSession.RunRibbonFunction(Editor, "Redo")
            Assert.Equal({"A3", "A4"}, Sheets(Project).Select(Function(Sheet) Sheet.Class.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ExternalWiresAreShownFromTheRibbonAndTheCallEnds()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Fixture.CreateSheet(Fixture.CreateProject(), "A3")
            ' A wire drawn on the sheet, and the sheet selected: the ribbon offers to show external
            ' wires; clicked, its command is closed.
            Fixture.PickThumbnail(Fixture.LibrarySymbols()(1))
            ' Two clicks with the library's wire symbol picked draw one wire from (100, 200) to
            ' (300, 200).
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 200))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(300, 200))
            ' Selecting the root item selects the sheet itself. DoEvents lets pending messages run
            ' before the ribbon function is called.
            Fixture.Display().RootGraphicalEditorItem.Selected = True
            Application.DoEvents()
            ' The call indent is taken before the command and must be the same afterwards, which
            ' shows the command's call was closed and not left open.
            Dim Indent As Integer = Session.UserFunctionCallIndent
            VeltaNoTestSession.RunRibbonFunction(Editor, "ShowExternalConnections")
            Assert.Equal(Indent, Session.UserFunctionCallIndent)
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
            ' The file size is taken before the change. The added sheet should make the file
            ' written by the auto-save larger.
            Dim SizeBefore As Long = New FileInfo(SavedFile).Length
            Fixture.CreateSheet(Project, "A3")
            Assert.True(Project.ObjectHasChanged)

            ' The session's auto-save timer ticks, as every ten minutes.
            Dim TimerProperty As Reflection.PropertyInfo = GetType(VeltaNoSession).GetProperty("AutoSaveTimer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            ' The timer is a private property of the session, reached through reflection. Raising
            ' OnTick runs its handler at once instead of waiting for the interval.
            Dim AutoSaveTimer As Timer = CType(TimerProperty.GetValue(Session, Nothing), Timer)
            VeltaNoTestSession.Raise(AutoSaveTimer, "OnTick", EventArgs.Empty)
            ' After the tick the project is no longer marked as changed and its file has grown, so
            ' it was written to the path given by SaveAs.
            Assert.False(Project.ObjectHasChanged)
            Assert.True(New FileInfo(SavedFile).Length > SizeBefore)
        End Using
    End Sub

End Class
