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

    ''' <summary>A new project saved under a name through the ribbon's Save as.</summary>
    Private Shared Function SavedProject(Fixture As VeltaNoTestSession, Name As String) As VeltaNoWorkObject
        Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
        Fixture.SelectInTree(Project)
        Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.Folder, Name & ".VeltaNoFile"))
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SaveAs")
        Return Project
    End Function

    ''' <summary>
    ''' A dialog handler that records the text of every message box the program shows and answers
    ''' Yes (Enter: the first button) to the one whose text starts with YesTo.
    ''' </summary>
    Private Shared Function AnswerMessages(Messages As List(Of String), Optional YesTo As String = Nothing) As Func(Of Form, Boolean)
        Dim Seen As New HashSet(Of Form)
        Return Function(Shown As Form)
                   If TypeOf Shown IsNot GalveLix.VeltaNoMessageBox Then Return False
                   Dim Text As String = String.Join(" ", Shown.Controls.OfType(Of Label).Select(Function(Shown_) Shown_.Text))
                   If Seen.Add(Shown) Then Messages.Add(Text)
                   If YesTo Is Nothing OrElse Not Text.StartsWith(YesTo) Then Return False
                   VeltaNoTestSession.Raise(Shown, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub ScratchPackage()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Messages As New List(Of String)
            Fixture.DialogHandler = AnswerMessages(Messages)
            Dim Project As VeltaNoWorkObject = SavedProject(Fixture, "Alpha")
            Fixture.SelectInTree(Project)
            Dim PackageFile As String = Path.Combine(Fixture.Folder, "Alpha.VeltaNoPackage")
            Fixture.FileAnswers.Enqueue(PackageFile)
            Try
                Project.ExportWorkObject()
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString & vbLf & Session.LastStackTrace)
            End Try
            Console.Error.WriteLine("msgs: " & String.Join(" | ", Messages))
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Console.Error.WriteLine("package exists " & File.Exists(PackageFile))
            If File.Exists(PackageFile) Then
                Using Zip = IO.Compression.ZipFile.OpenRead(PackageFile)
                    For Each E In Zip.Entries : Console.Error.WriteLine("  " & E.FullName) : Next
                End Using
            End If
            For Each D In Directory.GetDirectories(Fixture.EnvironmentsPath) : Console.Error.WriteLine("env dir " & D) : Next
        End Using
    End Sub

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
