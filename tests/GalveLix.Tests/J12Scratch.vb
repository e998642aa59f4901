Imports ElviNo
Imports GalveLix

Public Class J12Scratch
    Shared Sub Log(S As String)
        Console.Error.WriteLine("J12: " & S)
    End Sub

    <Fact>
    Public Sub Explore()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            VeltaNoTestSession.RunRibbonFunction(Fixture.OpenEditor(), "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).Single
            For Each Size As String In {"A3", "A4"}
                Fixture.SelectInTree(Project)
                Fixture.ExplorerAnswers.Enqueue(Size)
                VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSheet")
            Next
            Dim Editor = Fixture.Editor
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateRectangle")
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 100))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(300, 200))
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
            Dim Sheet As VeltaNoSheet = CType(Fixture.Display().SourceVeltaNoObject, VeltaNoSheet)
            Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Single.DrawingLineColor = Color.Red
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "PrintPreview")
            Log("preview flag " & Fixture.Session.PrintForPrintPreview & " controller " & Fixture.Session.CurrentPrintDocument.PrintController.GetType.FullName)
            Fixture.DialogHandler = Function(Window As Form)
                                        Log("dialog " & Window.GetType.Name)
                                        Dim Explorer As VeltaNoExplorerForm = TryCast(Window, VeltaNoExplorerForm)
                                        If Explorer Is Nothing Then Return False
                                        Log("offered " & Explorer.GetSelectedVeltaNoObjects.Count)
                                        VeltaNoTestSession.RunRibbonFunction(Explorer, "ValidateSelection")
                                        Return True
                                    End Function
            Fixture.SelectInTree(Project)
            Log("sel " & String.Join(",", Editor.SelectedVeltaNoUIItems.InnerList.Select(Function(I) I.SourceVeltaNoObject.GetType.Name)))
            Dim Ri = Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("PrintDocument")
            Log("callers " & String.Join(",", Ri.CallerObjects.Select(Function(C) C.GetType.Name)) & " enabled " & Ri.Enabled & " threading " & VeltaNoThreadingProcess.ThreadingInProcess)
            AddHandler Fixture.Session.CurrentPrintDocument.PrintPage, Sub(s, e) Log("page " & e.PageSettings.Landscape)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "PrintDocument")
            Log("closed " & String.Join("|", Fixture.ClosedWindows))
        End Using
    End Sub
End Class
