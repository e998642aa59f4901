Imports ElviNo
Imports GalveLix

' WinForms dialogs run on the test's thread, the session is global and the licence stand-in has one
' port: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared test fixture: a session started behind the licence check, as the program starts it.
''' Each instance has its own temporary folder holding the settings folder (XDG_CONFIG_HOME, which
''' Mono's ApplicationData follows) and an environments folder with one environment made by the
''' kernel's own creation code. Start runs what RenvaRen does (the session's constructor, whose
''' licence check the stand-in refuses, then the start's steps); OpenEditor what its ShowEditor does.
''' </summary>
Public Class VeltaNoTestSession
    Implements IDisposable

    Public Const EnvironmentName As String = "Standard Environment"
    Private Shared _LicenceServer As LicenceServer.LicenceStandIn

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "VeltaNoTests-" & Guid.NewGuid.ToString("N"))
    Public Session As VeltaNoSession
    Public Editor As VeltaNoEditorForm
    ''' <summary>Called first for each modal window found open; True when it dealt with the window.</summary>
    Public DialogHandler As Func(Of Form, Boolean)
    ''' <summary>Texts of the windows the closer closed, in order.</summary>
    Public ReadOnly ClosedWindows As New List(Of String)
    '''<summary>Answers the next text questions (frmUserInput) with OK, in order; others are cancelled.</summary>
    Public ReadOnly Answers As New Queue(Of String)
    '''<summary>Answers the next file dialogs (open, save as) with these paths, in order.</summary>
    Public ReadOnly FileAnswers As New Queue(Of String)
    '''<summary>Answers the next program message boxes (buttons painted in a tray) with the button of this text.</summary>
    Public ReadOnly MessageAnswers As New Queue(Of String)
    '''<summary>Answers the next explorer dialogs: selects the row showing the object with this label, then OK.</summary>
    Public ReadOnly ExplorerAnswers As New Queue(Of String)
    Private ReadOnly _Closer As New Timer With {.Interval = 300}
    Private _Waits As Integer
    Private ReadOnly _Handling As New HashSet(Of Form)
    Private ReadOnly _Sessions As New List(Of VeltaNoSession)

    Public ReadOnly Property EnvironmentsPath As String
        Get
            Return Path.Combine(Folder, "Environments")
        End Get
    End Property

    Public ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Folder, "config", VeltaNoObject.cstVeltaNoSettingsFolderName, VeltaNoObject.cstVeltaNoSettingsFileName)
        End Get
    End Property

    ''' <summary>
    ''' FirstStart leaves the settings file as the installer does (environments path only);
    ''' otherwise it is the file of a user who started before.
    ''' </summary>
    Public Sub New(Optional FirstStart As Boolean = False)
        If _LicenceServer Is Nothing Then
            _LicenceServer = New LicenceServer.LicenceStandIn
            Try
                _LicenceServer.Start()
            Catch ex As Exception
                ' Already listening (started by the README's command).
            End Try
        End If
        System.Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Folder, "config"))
        ' A file dialog opened without a folder starts on the desktop, which Mono's dialog needs to
        ' exist before it takes a typed path (a user has one).
        System.Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(Folder, "Desktop"))
        Directory.CreateDirectory(Path.Combine(Folder, "Desktop"))
        Directory.CreateDirectory(EnvironmentsPath)
        AddHandler _Closer.Tick, AddressOf CloseModalWindows
        _Closer.Start()

        Dim Settings As New VeltaNoSessionSettings
        Settings.Add(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentPathName, EnvironmentsPath)
        Settings.Add(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentName, EnvironmentName)
        If Not FirstStart Then
            Settings.Add(VeltaNoObject.cstVeltaNoSettingFirstStartUp, VeltaNoObject.cstVeltaNoFALSE)
            Settings.Add(VeltaNoObject.cstVeltaNoSettingShowWelcomeForm, VeltaNoObject.cstVeltaNoFALSE)
        End If
        VeltaNoFileSystem.SaveToXML(Settings, SettingsFile)

        ' The environment: a session started on the empty environments folder stops after its
        ' warning and folder dialog (both closed, the choice cancelled); its CreateEnvironment
        ' then makes the environment with the kernel's own creation code.
        Dim FirstSession As New VeltaNoSession(False, False, GetType(VeltaNoSession).Assembly.GetName.Version.ToString)
        _Sessions.Add(FirstSession)
        FirstSession.CurrentEnvironmentsPath = EnvironmentsPath
        VeltaNoStandardEnvironment.Fill(FirstSession.CreateEnvironment(EnvironmentName, True))
        ClosedWindows.Clear()
    End Sub

    ''' <summary>
    ''' Starts a session as RenvaRen does: its constructor (the stand-in refuses the licence, the
    ''' refusal message is closed and Quit runs), then, behind the check, the test's own view state
    ''' (level 3, no function restricted) and the start's steps (StartUpClass.StartSession).
    ''' </summary>
    Public Function Start(Optional RequiredElementToOpen As String = Nothing) As VeltaNoSession
        Dim UsersSettings As String = File.ReadAllText(SettingsFile)
        Session = New VeltaNoSession(False, False, GetType(VeltaNoSession).Assembly.GetName.Version.ToString)
        _Sessions.Add(Session)
        Session.CurrentView.LatestViewState = New RalraRia.VeltaNoViewState("", 3, True, "Test user", "", "", "", "", "")
        ' Behind the check the refusal's Quit did not happen: the session runs on, and the two
        ' settings that Quit rewrote (the opened elements, the first start-up) are the user's again.
        Session.SessionExiting = False
        File.WriteAllText(SettingsFile, UsersSettings)
        Dim Saved As New VeltaNoSessionSettings(SettingsFile)
        Session.GetSettingByName(VeltaNoObject.cstVeltaNoSettingOpenedElements)(True) = Saved.GetSettingValue(VeltaNoObject.cstVeltaNoSettingOpenedElements, "")
        Session.GetSettingByName(VeltaNoObject.cstVeltaNoSettingFirstStartUp)(True) = Saved.GetSettingValue(VeltaNoObject.cstVeltaNoSettingFirstStartUp, VeltaNoObject.cstVeltaNoTRUE)

        VeltaNoThreadingProcess.ThreadingInProcess = True
        Dim CurrentEnvironment As VeltaNoEnvironment = Session.Environment(True)
        Session.OpenLastOpenedElements(RequiredElementToOpen)
        VeltaNoThreadingProcess.ThreadingInProcess = False
        Return Session
    End Function

    ''' <summary>Opens the editor form as RenvaRen's ShowEditor does.</summary>
    Public Function OpenEditor() As VeltaNoEditorForm
        Session.Addon = New RenvaRenAddon.AddOn()
        Editor = New VeltaNoEditorForm(Session)
        VeltaNoSession.ApplicationInitialising = True
        For Each TopObject As VeltaNoWorkObject In CType(Session, VeltaNoObject).ChildrenWorkObjects.List
            If TypeOf TopObject Is VeltaNoLibrary = False Then Editor.SetUIStatsForWorkObject(TopObject)
            TopObject.ResetCashedValues(True, Nothing)
        Next
        VeltaNoSession.ApplicationInitialising = False
        If Session.CollaborativeWorkManager IsNot Nothing Then Session.CollaborativeWorkManager.ResetTimer()
        Editor.Show()
        Editor.InitaliseZoomAllForAllViews()
        Editor.Refresh()
        Editor.ShowWelcomeForm(False)
        Application.DoEvents()
        Return Editor
    End Function

    ''' <summary>Quits the session (as closing the editor does) and starts the next one on the same folder.</summary>
    Public Function Restart() As VeltaNoSession
        CloseEditor()
        Session.Quit()
        Return Start()
    End Function

    Public Sub CloseEditor()
        If Editor Is Nothing Then Exit Sub
        Editor.Dispose()
        Editor = Nothing
    End Sub

    ''' <summary>Clicks the ribbon item of a function call as the ribbon does on mouse up.</summary>
    Public Shared Sub RunRibbonFunction(Form As VeltaNoForm, FunctionCall As String)
        Dim Item As VeltaNoRibbonItem = Form.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(FunctionCall)
        If Item Is Nothing Then Throw New InvalidOperationException("No ribbon item for " & FunctionCall)
        Item.IconOrMenuClicked()
        Application.DoEvents()
    End Sub

    ''' <summary>A new project, made from the ribbon with the session selected (Create/Add, Project).</summary>
    Public Function CreateProject() As VeltaNoWorkObject
        SelectInTree(Session)
        Dim Before As List(Of VeltaNoObject) = Session.GetProjects()
        RunRibbonFunction(Editor, "CreateSubItem|Project")
        Dim Created As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).SingleOrDefault(Function(Project) Not Before.Contains(Project))
        If Created Is Nothing Then Throw New InvalidOperationException("No project created; windows closed: " & String.Join(" | ", ClosedWindows))
        Return Created
    End Function

    ''' <summary>A new sheet of the size named (A4, A3, A2) in a project or system, from the ribbon with it selected; its view opens.</summary>
    Public Function CreateSheet(Owner As VeltaNoWorkObject, Optional SheetSize As String = "A3") As VeltaNoSheet
        SelectInTree(Owner)
        Dim Before As New List(Of VeltaNoObject)(Owner.ChildrenWorkObjects.List.Cast(Of VeltaNoObject))
        ExplorerAnswers.Enqueue(SheetSize)
        RunRibbonFunction(Editor, "CreateSheet")
        Return Owner.ChildrenWorkObjects.List.OfType(Of VeltaNoSheet).Single(Function(Sheet) Not Before.Contains(Sheet))
    End Function

    ''' <summary>Selects an object's row in the editor's tree, as a click on the row does.</summary>
    Public Sub SelectInTree(SourceObject As VeltaNoObject)
        Dim Row As VeltaNoGridRow = FindRow(Editor.MainEditorContainer.MainView.TreeView.RootRow, Function(Shown) Shown Is SourceObject)
        If Row Is Nothing Then Throw New InvalidOperationException("No row shows " & SourceObject.DisplayedLabel)
        Row.Selected = True
        Application.DoEvents()
    End Sub

    '''<summary>
    ''' Selects the rows of several objects in the tree of a view (the editor's displayed view when
    ''' none is given), as a click then clicks with Ctrl held do.
    '''</summary>
    Public Sub SelectRows(View As VeltaNoView, ParamArray SourceObjects As VeltaNoObject())
        If View Is Nothing Then View = CType(Editor.GetDisplayedView(), VeltaNoView)
        For Each SourceObject As VeltaNoObject In SourceObjects
            Dim Row As VeltaNoGridRow = FindRow(View.TreeView.RootRow, Function(Shown) Shown Is SourceObject)
            ' Rows of objects just added come with the view's next refresh.
            For Waits As Integer = 1 To 20
                If Row IsNot Nothing Then Exit For
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                Row = FindRow(View.TreeView.RootRow, Function(Shown) Shown Is SourceObject)
            Next
            If Row Is Nothing Then Throw New InvalidOperationException("No row shows " & SourceObject.DisplayedLabel)
            If SourceObject Is SourceObjects(0) Then Row.Selected = True Else Editor.AddToSelectedItems(Row, True, True)
        Next
        Editor.SetRibbon()
        Application.DoEvents()
    End Sub

    '''<summary>The row showing this object under a row, its query rows built as they are shown.</summary>
    Public Shared Function FindRow(Row As VeltaNoGridRow, Source As VeltaNoObject) As VeltaNoGridRow
        Return FindRow(Row, Function(Shown) Shown Is Source)
    End Function

    Private Shared Function FindRow(Row As VeltaNoGridRow, Shows As Func(Of VeltaNoObject, Boolean)) As VeltaNoGridRow
        If Row.SourceVeltaNoObject IsNot Nothing AndAlso Shows(Row.SourceVeltaNoObject) Then Return Row
        ' As a click on the row's arrow: its query rows are built when first shown.
        If Row.ExecutedQueries.Count > 0 Then Row.SubRowsExpanded = True
        For Each Query As VeltaNoGridRowExecutedQuery In Row.ExecutedQueries
            For Each SubRow As VeltaNoGridRow In Query.Rows
                Dim Found As VeltaNoGridRow = FindRow(SubRow, Shows)
                If Found IsNot Nothing Then Return Found
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>The graphical display of the editor's active view.</summary>
    Public Function Display() As VeltaNoGraphicalDisplay
        Return CType(Editor.GetDisplayedView(), VeltaNoView).GraphicalDisplay
    End Function

    ''' <summary>A click on a thumbnail of the editor's library panel, as a user picks what to place.</summary>
    Public Sub PickThumbnail(Thumbnail As VeltaNoGraphicalObject)
        Dim Viewer As VeltaNoThumbnailViewer = Editor.MainEditorContainer.LibraryEditor.ThumbnailViewers(CType(Thumbnail.Parent, VeltaNoLibraryFolder))
        Dim Area As Rectangle = Viewer.GetThumnailArea(Thumbnail)
        Click(Viewer, New Point(Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2))
    End Sub

    ''' <summary>
    ''' The environment's component symbol and wire as a user finds them: the "Symbols" folder of
    ''' the editor's library panel, opened with a click on its header.
    ''' </summary>
    Public Function LibrarySymbols() As VeltaNoGraphicalObject()
        Dim Panel As VeltaNoLibraryEditor = Editor.MainEditorContainer.LibraryEditor
        Dim Folder As VeltaNoLibraryFolder = Panel.CurrentLibrary.GetLibraryFolderByName("Symbols")
        Dim Header As Rectangle = Folder.HeaderDisplayedArea
        Click(LibraryFolderTray(), New Point(Header.X + 20, Header.Y + Header.Height \ 2))
        Dim Thumbnails As List(Of VeltaNoGraphicalObject) = Folder.GetAllThumbnails.List.Cast(Of VeltaNoGraphicalObject).ToList
        Return {Thumbnails.OfType(Of VeltaNoWorkBlock).Single, Thumbnails.OfType(Of VeltaNoConnection).Single}
    End Function

    '''<summary>The library panel's tray of folders, where the folders' headers are clicked.</summary>
    Public Function LibraryFolderTray() As PictureBox
        Return CType(GetType(VeltaNoLibraryEditor).GetProperty("LibraryFolderTray", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Editor.MainEditorContainer.LibraryEditor), PictureBox)
    End Function

    ''' <summary>A left click on the display at a pixel position, raised as WinForms raises it.</summary>
    Public Shared Sub Click(Target As Control, Position As Point, Optional Button As MouseButtons = MouseButtons.Left)
        Dim Args As New MouseEventArgs(Button, 1, Position.X, Position.Y, 0)
        Raise(Target, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Position.X, Position.Y, 0))
        Raise(Target, "OnMouseDown", Args)
        Raise(Target, "OnClick", Args)
        Raise(Target, "OnMouseClick", Args)
        Raise(Target, "OnMouseUp", Args)
        Application.DoEvents()
    End Sub

    ''' <summary>Raises a control's (or timer's) protected On* method: its event and the handlers joined to it.</summary>
    Public Shared Sub Raise(Target As Object, OnMethod As String, Args As EventArgs)
        Target.GetType.GetMethod(OnMethod, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {Args.GetType}, Nothing).Invoke(Target, {Args})
    End Sub

    ''' <summary>Saves what the screen shows (Xvfb) as a PNG, to look at under a test.</summary>
    Public Shared Sub Screenshot(FilePath As String)
        Application.DoEvents()
        Using Import As Process = Process.Start("import", "-window root """ & FilePath & """")
            Import.WaitForExit(20000)
        End Using
    End Sub

    Private Sub CloseModalWindows(sender As Object, e As EventArgs)
        For Each OpenForm As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Answering a window runs the program's code, which may pump this timer again: a
            ' window being answered is left alone, a window it opens is handled.
            ' It runs from the message loop, not in this tick: a window it opens gets its own ticks.
            If Not OpenForm.Modal OrElse Not OpenForm.Visible OrElse _Handling.Contains(OpenForm) Then Continue For
            _Handling.Add(OpenForm)
            Dim Handled As Form = OpenForm
            OpenForm.BeginInvoke(New MethodInvoker(Sub()
                                                       Try
                                                           HandleModalWindow(Handled)
                                                       Finally
                                                           _Handling.Remove(Handled)
                                                       End Try
                                                   End Sub))
        Next
    End Sub

    Private Sub HandleModalWindow(OpenForm As Form)
        ' Answered or closed meanwhile (a box hides itself once a button is clicked).
        If OpenForm.IsDisposed OrElse Not OpenForm.Visible Then Exit Sub
        If DialogHandler IsNot Nothing AndAlso DialogHandler(OpenForm) Then Exit Sub
        Dim Question As InputDialogLibrary.frmUserInput = TryCast(OpenForm, InputDialogLibrary.frmUserInput)
        If Question IsNot Nothing AndAlso Answers.Count > 0 Then
            ClosedWindows.Add("frmUserInput: " & Question.lblQuestion.Text)
            Question.txtStringInput.Text = Answers.Dequeue()
            Question.AcceptButton.PerformClick()
            Exit Sub
        End If
        Dim Explorer As VeltaNoExplorerForm = TryCast(OpenForm, VeltaNoExplorerForm)
        If Explorer IsNot Nothing AndAlso ExplorerAnswers.Count > 0 Then
            ' The rows may come a few ticks after the dialog opens.
            Dim Label As String = ExplorerAnswers.Peek()
            Dim Row As VeltaNoGridRow = FindRow(Explorer.MainView.TreeView.RootRow, Function(Shown) Shown.DisplayedLabel = Label)
            If Row Is Nothing AndAlso _Waits < 10 Then _Waits += 1 : Exit Sub
            _Waits = 0
            ClosedWindows.Add("VeltaNoExplorerForm: " & ExplorerAnswers.Dequeue())
            If Row IsNot Nothing Then
                Row.Selected = True
                RunRibbonFunction(Explorer, "ValidateSelection")
                Exit Sub
            End If
        End If
        ' The program's message boxes paint their buttons: the mouse goes to the one answered and clicks.
        Dim Tray As Reflection.PropertyInfo = OpenForm.GetType.GetProperty("ButtonsTray", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If Tray IsNot Nothing AndAlso MessageAnswers.Count > 0 Then
            Dim Answer As String = MessageAnswers.Peek()
            For Each Button As Object In Tray.GetValue(OpenForm, Nothing).Buttons
                If Button.Prompt <> Answer AndAlso Button.PromptID <> Answer Then Continue For
                ClosedWindows.Add(OpenForm.GetType.Name & ": " & MessageAnswers.Dequeue())
                Dim Area As Rectangle = CType(Button.DisplayedArea, Rectangle)
                Dim Centre As New Point(Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2)
                Raise(OpenForm, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Centre.X, Centre.Y, 0))
                Raise(OpenForm, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Centre.X, Centre.Y, 0))
                ' Some boxes answer on the click that follows, while they still show.
                If OpenForm.Visible Then Raise(OpenForm, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, Centre.X, Centre.Y, 0))
                Exit Sub
            Next
        End If
        Dim Owner As Object = OpenForm.GetType.GetField("owner", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)?.GetValue(OpenForm)
        If TypeOf Owner Is FolderBrowserDialog AndAlso FileAnswers.Count > 0 Then
            ClosedWindows.Add("FolderBrowserDialog: " & FileAnswers.Peek)
            CType(Owner, FolderBrowserDialog).SelectedPath = FileAnswers.Dequeue()
            OpenForm.Controls.OfType(Of Button).First(Function(B) B.Text = "OK").PerformClick()
            Exit Sub
        End If
        If OpenForm.GetType.FullName = "System.Windows.Forms.CommonDialog+DialogForm" AndAlso FileAnswers.Count > 0 Then
            Dim FileNameBox As ComboBox = OpenForm.Controls.OfType(Of ComboBox).FirstOrDefault(Function(Box) Box.DropDownStyle = ComboBoxStyle.DropDown AndAlso Box.GetType Is GetType(ComboBox))
            ' Mono fills the dialog's controls a little after the form appears: answer on a later tick.
            If FileNameBox Is Nothing Then Exit Sub
            ClosedWindows.Add("DialogForm: " & OpenForm.Text & ": " & FileAnswers.Peek)
            FileNameBox.Text = FileAnswers.Dequeue()
            Dim OpenButton As Button = OpenForm.Controls.OfType(Of Button).First(Function(B) B.Text = "Save" OrElse B.Text = "Open")
            ' Clicked after this tick, so that a window the click opens is answered on a later tick.
            OpenForm.BeginInvoke(New Action(AddressOf OpenButton.PerformClick))
            Exit Sub
        End If
        ClosedWindows.Add(OpenForm.GetType.Name & ": " & OpenForm.Text)
        OpenForm.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Closer.Stop()
        CloseEditor()
        ' A session ends with its process in the program; here the next tests run on, so the
        ' auto-save timers of this test's sessions must not fire in them.
        For Each Ended As VeltaNoSession In _Sessions
            CType(GetType(VeltaNoSession).GetProperty("AutoSaveTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Ended), Timer).Stop()
        Next
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub

End Class
