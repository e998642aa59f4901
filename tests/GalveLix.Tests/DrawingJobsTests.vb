Imports ElviNo
Imports GalveLix

Public Class DrawingJobsTests

    <Fact>
    Public Sub Explore()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).First
            Dim Sheet As New VeltaNoSheet(Project, "A3")
            Dim View = Editor.MainEditorContainer.ViewTray.AddView(Sheet, False)
            Application.DoEvents()
            Console.Error.WriteLine("view " & (View IsNot Nothing) & " display " & (Fixture.Display() IsNot Nothing))
            Dim D = Fixture.Display()
            Console.Error.WriteLine("root " & (D.RootGraphicalEditorItem IsNot Nothing) & " size " & D.Size.ToString & " zoom " & D.ZoomRatio)
            D.RootGraphicalEditorItem.Selected = True
            Application.DoEvents()
            Dim T = Editor.FormRibbon.RibbonTemplate
            For Each Tab As VeltaNoRibbonTab In T.Tabs
                For Each Sec As VeltaNoRibbonTabSection In Tab.Sections
                    Console.Error.WriteLine(Tab.Name & "/" & Sec.Name & ": " & String.Join(", ", Sec.RibbonItems.Cast(Of VeltaNoRibbonItem).Select(Function(R) R.FunctionCall)))
                Next
            Next
            Dim Item = T.GetRibbonItemByFunctionCall("CreateLineSegment")
            Console.Error.WriteLine("item " & (Item IsNot Nothing))
            Try
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateLineSegment")
                VeltaNoTestSession.Click(D, New Point(100, 100))
                VeltaNoTestSession.Click(D, New Point(300, 200))
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
            End Try
            Console.Error.WriteLine("expected " & D.RootGraphicalEditorItem.GetScaledMousePosition(New Point(100, 100), True).ToString & D.RootGraphicalEditorItem.GetScaledMousePosition(New Point(300, 200), True).ToString)
            Describe(Sheet, "")
            VeltaNoTestSession.Screenshot("/tmp/j10/a.png")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
        End Using
    End Sub
    Sub Describe(O As VeltaNoObject, Indent As String)
        Dim Txt = Indent & O.GetType.Name & " class=" & If(TryCast(O, VeltaNoWorkObject)?.Class Is Nothing, "-", CType(O, VeltaNoWorkObject).Class.Name)
        Dim CP = TryCast(O, VeltaNoConstructionPoint)
        If CP IsNot Nothing Then Txt &= " stored=" & CP.StoredPosition.ToString
        Console.Error.WriteLine(Txt)
        For Each C As VeltaNoObject In O.Children.List
            If TypeOf C Is VeltaNoGraphicalElement Then Describe(C, Indent & "  ")
        Next
    End Sub
End Class
