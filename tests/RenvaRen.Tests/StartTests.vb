Imports System.Collections.ObjectModel
Imports ElviNo
Imports RenvaRen

''' <summary>
''' RenvaRen's start, behind the licence check. The session is made as the splash makes it
''' (the stand-in refuses the licence: the message is closed and Quit runs); the test then sets the
''' view state itself and runs the start's own steps.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' As the splash does: VeltaNoStartUpClass.StartSession on a loading thread, the UI thread
    ''' waiting for it (the splash's timer).
    ''' </summary>
    Private Shared Function StartBehindTheCheck(Fixture As VeltaNoTestSession, Optional RequiredElementToOpen As String = Nothing) As VeltaNoSession
        Fixture.Session = New VeltaNoSession(False, False, GetType(VeltaNoStartUpClass).Assembly.GetName.Version.ToString)
        Assert.Equal(-1, Fixture.Session.ViewLevel)
        Fixture.Session.CurrentView.LatestViewState = New RalraRia.VeltaNoViewState("", 3, True, "Test user", "", "", "", "", "")
        Fixture.Session.SessionExiting = False

        Dim StartUp As New VeltaNoStartUpClass(Fixture.Session, Nothing, RequiredElementToOpen)
        Dim LoadingThread As New Threading.Thread(AddressOf StartUp.StartSession)
        LoadingThread.Start()
        While LoadingThread.IsAlive
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        End While
        Return Fixture.Session
    End Function

    ''' <summary>A project saved by an earlier session, which then quits.</summary>
    Private Shared Function SaveProject(Fixture As VeltaNoTestSession) As String
        Dim Session As VeltaNoSession = StartBehindTheCheck(Fixture)
        Dim ProjectPath As String = Path.Combine(Fixture.Folder, "Saved project" & VeltaNoObject.cstVeltaNoFileExtension)
        Assert.True(CType(Session.AddWorkObject("Project"), VeltaNoObject).Save(ProjectPath, True, False, True))
        Session.Quit()
        Return ProjectPath
    End Function

    Private Shared Function OpenedProject(Session As VeltaNoSession) As VeltaNoWorkObject
        Return CType(Assert.Single(Session.GetProjects()), VeltaNoWorkObject)
    End Function

    <Fact>
    Public Sub FileGivenOnTheCommandLineOpensInTheEditorWithTheAddOnSet()
        Using Fixture As New VeltaNoTestSession
            Dim ProjectPath As String = SaveProject(Fixture)

            Dim Session As VeltaNoSession = StartBehindTheCheck(Fixture, ProjectPath)
            Dim Editor As GalveLix.VeltaNoEditorForm = Fixture.OpenEditor()

            Dim Project As VeltaNoWorkObject = OpenedProject(Session)
            Assert.Equal(ProjectPath, Project.FilePath)
            Assert.IsType(Of RenvaRenAddon.AddOn)(Session.Addon)
            Assert.True(Editor.Visible)
            ' Its row in the editor's tree (SelectInTree fails when no row shows it).
            Fixture.SelectInTree(Project)
        End Using
    End Sub

    <Fact>
    Public Sub SecondLaunchOpensItsFileInTheRunningSession()
        Using Fixture As New VeltaNoTestSession
            Dim ProjectPath As String = SaveProject(Fixture)
            Dim Session As VeltaNoSession = StartBehindTheCheck(Fixture)
            Fixture.OpenEditor()
            Assert.Empty(Session.GetProjects())

            ' The running program (My.Application) raises StartupNextInstance with the second
            ' launch's command line.
            Dim RunningApplication As Object = GetType(VeltaNoStartUpClass).Assembly.GetType("RenvaRen.My.MyProject").GetProperty("Application", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
            RunningApplication.CurrentSession = Session
            RunningApplication.EditorForm = Fixture.Editor
            Dim SecondLaunch As New ApplicationServices.StartupNextInstanceEventArgs(New ReadOnlyCollection(Of String)({ProjectPath}), True)
            RunningApplication.GetType.GetMethod("OnStartupNextInstance", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(RunningApplication, {SecondLaunch})

            Assert.Equal(ProjectPath, OpenedProject(Session).FilePath)
        End Using
    End Sub

    ''' <summary>
    ''' Behind the check, an environment in enhanced multi-user mode whose
    ''' collaboration folder is a file reports the sharing error; the splash's own
    ''' ManageEnhancedMultiUserEnvSharingError is answered with "Change environments path" and the
    ''' new folder, its restart message is closed; the settings file then holds the new path and
    ''' VeltaNoRestarter.exe, started beside the program, starts RenvaRen.exe from that folder.
    ''' </summary>
    <Fact>
    Public Sub ChangedEnvironmentsPathIsSavedAndTheProgramRestarts()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = StartBehindTheCheck(Fixture)
            Dim Environment As VeltaNoEnvironment = Session.Environment(True)
            Environment.AddSetting("Enhanced multi-user", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoTRUE)
            Environment.Save()
            Dim SharedPath As String = Path.Combine(Fixture.Folder, "Shared environments")
            My.Computer.FileSystem.CopyDirectory(Environment.EnvironmentPath, Path.Combine(SharedPath, VeltaNoTestSession.EnvironmentName))
            ' A file where the collaboration folder must be: the environment is not shared properly.
            File.WriteAllText(Environment.CollaborationFolderPath, "")
            Assert.True(Environment.EnhancedMultiUserEnvSharingError)

            Dim RunningApplication As Object = GetType(VeltaNoStartUpClass).Assembly.GetType("RenvaRen.My.MyProject").GetProperty("Application", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
            RunningApplication.CurrentSession = Session
            ' The splash's constructor runs the licence check and ends the process; the method
            ' uses nothing that it sets.
            Dim Splash As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(VeltaNoSplashScreen))
            Dim RestartedProgram As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenvaRen.exe")
            Dim Before As New HashSet(Of Integer)(Process.GetProcesses().Select(Function(Running) Running.Id))
            Fixture.MessageAnswers.Enqueue("Change environments path")
            Fixture.FileAnswers.Enqueue(SharedPath)
            GetType(VeltaNoSplashScreen).GetMethod("ManageEnhancedMultiUserEnvSharingError", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Splash, Nothing)

            Assert.Empty(Fixture.MessageAnswers)
            Assert.Empty(Fixture.FileAnswers)
            Assert.Equal(SharedPath, New VeltaNoSessionSettings(Fixture.SettingsFile).GetSettingValue(VeltaNoObject.cstVeltaNoSettingsDefaultEnvironmentPathName, ""))
            ' Only the restarter starts RenvaRen.exe from this folder; the started program is ended here.
            Dim Restarted As Process = Nothing
            Dim Waited As Stopwatch = Stopwatch.StartNew()
            While Restarted Is Nothing AndAlso Waited.Elapsed.TotalSeconds < 30
                Threading.Thread.Sleep(200)
                Restarted = Process.GetProcesses().FirstOrDefault(Function(Running) Not Before.Contains(Running.Id) AndAlso CommandLine(Running).Contains(RestartedProgram))
            End While
            Assert.NotNull(Restarted)
            Restarted.Kill()
        End Using
    End Sub

    ''' <summary>The arguments of a process's command line (Linux), none when it has ended.</summary>
    Private Shared Function CommandLine(Running As Process) As String()
        Try
            Return File.ReadAllText("/proc/" & Running.Id & "/cmdline").Split(ChrW(0))
        Catch ex As Exception
            Return {}
        End Try
    End Function

End Class
