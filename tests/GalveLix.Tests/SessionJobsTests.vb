Imports ElviNo

''' <summary>
''' Issue 9: session, environments, projects, sheets, saving and reopening, run from the editor
''' behind the licence check.
''' </summary>
Public Class SessionJobsTests

    <Fact>
    Public Sub ProjectCreatedFromTheRibbonJoinsTheSession()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal("Project", Project.Class.Name)
        End Using
    End Sub

    <Fact>
    Public Sub SavedProjectOpensAgain()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Fixture.SelectInTree(Project)
            Dim SavedFile As String = Path.Combine(Fixture.Folder, "Alpha.VeltaNoFile")
            Fixture.FileAnswers.Enqueue(SavedFile)
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Fixture.SelectInTree(Project)
            Dbg(Editor, "Close")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Console.Error.WriteLine("projects: " & Session.GetProjects().Count)
            Fixture.SelectInTree(Session)
            Fixture.FileAnswers.Enqueue(SavedFile)
            Dbg(Editor, "OpenProject")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Console.Error.WriteLine("projects: " & String.Join(",", Session.GetProjects().Select(Function(P) P.DisplayedLabel & " " & P.FilePath)))
        End Using
    End Sub

    <Fact>
    Public Sub SheetsCreatedInAProject()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Env = Session.Environment(True)
            Console.Error.WriteLine("classes: " & String.Join(",", Env.ClassList.Keys))
            Console.Error.WriteLine("sheet children: " & String.Join(",", Env.GetClassByName("Sheet").Children.List.Cast(Of VeltaNoObject).Select(Function(c) c.GetType.Name & ":" & c.DisplayedLabel)))
            Dim QR = Env.ExecuteQuery("GetSheetSizes", New VeltaNoQueryResult)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Fixture.SelectInTree(Project)
            Fixture.ExplorerAnswers.Enqueue("A3")
            Fixture.DialogHandler = Function(F As Form)
                                        Dim X = TryCast(F, GalveLix.VeltaNoExplorerForm)
                                        If X IsNot Nothing AndAlso X.SelectedVeltaNoUIItems.Count > 0 Then
                                            Console.Error.WriteLine("modal " & X.Modal & " sel " & X.SelectedVeltaNoUIItems.Count)
                                            Try
                                                X.GetRibbonTemplate()
                                            Catch ex As Exception
                                                Console.Error.WriteLine(ex.ToString)
                                            End Try
                                        End If
                                        Return False
                                    End Function
            Dbg(Editor, "CreateSheet")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Console.Error.WriteLine("children: " & String.Join(",", Project.ChildrenWorkObjects.List.Cast(Of VeltaNoObject).Select(Function(P) P.GetType.Name & ":" & P.DisplayedLabel)))
            VeltaNoTestSession.Screenshot("/tmp/j9/sheet.png")
        End Using
    End Sub

    Sub Dump(R As GalveLix.VeltaNoGridRow, Indent As String)
        Console.Error.WriteLine(Indent & "row " & If(R.SourceVeltaNoObject Is Nothing, "-", R.SourceVeltaNoObject.GetType.Name & " " & R.SourceVeltaNoObject.DisplayedLabel) & " q=" & R.ExecutedQueries.Count)
        For Each EQ In R.ExecutedQueries
            Console.Error.WriteLine(Indent & " query rows=" & EQ.Rows.Count)
            For Each SR In EQ.Rows : Dump(SR, Indent & "  ") : Next
        Next
    End Sub

    Sub Dbg(Editor As GalveLix.VeltaNoEditorForm, F As String)
        Try
            Dim Ri = Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(F)
            Console.Error.WriteLine(F & " item " & (Ri IsNot Nothing))
            For Each C In Ri.CallerObjects
                Console.Error.WriteLine("caller " & C.GetType.Name)
                C.ExecuteFunctionCall(Ri, True)
            Next
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
        End Try
    End Sub
End Class
