Imports ElviNo

''' <summary>
''' Issue 13: library, symbol authoring, classes and catalogue, panel layout, revisions and options,
''' run from the editor behind the licence check.
''' </summary>
Public Class LibraryAndCatalogueJobsTests

    <Fact>
    Public Sub Probe()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Items = Editor.FormRibbon.RibbonTemplate
            Console.Error.WriteLine("ITEMS " & String.Join(",", Items.AllRibbonItemsByFunctionCall.Keys))
            Console.Error.WriteLine("lib " & If(Session.CurrentLibrary Is Nothing, "none", Session.CurrentLibrary.DisplayedLabel))
            VeltaNoTestSession.Screenshot("/tmp/j13/start.png")
        End Using
    End Sub

    <Fact>
    Public Sub ProbeEnv()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Env = Session.Environment(True)
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Environments")
            Fixture.SelectInTree(Env)
            Console.Error.WriteLine("ITEMS " & String.Join(",", Editor.FormRibbon.RibbonTemplate.AllRibbonItemsByFunctionCall.Keys))
            Fixture.Answers.Enqueue("NF1")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateNumberingFormat")
            Fixture.Answers.Enqueue("NF1")
            Fixture.Answers.Enqueue("")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateNumberingFormat")
            Console.Error.WriteLine("NF " & String.Join(",", Env.NumberingFormats.Keys))
            Fixture.Answers.Enqueue("LOV1")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateListOfValues")
            Console.Error.WriteLine("LOV " & String.Join(",", Env.ListOfValues.Keys))
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            VeltaNoTestSession.Screenshot("/tmp/j13/env.png")
        End Using
    End Sub

    <Fact>
    Public Sub ProbeClass()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Env = Session.Environment(True)
            Fixture.Answers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateComponentClass")
            Fixture.Answers.Enqueue("Relay")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateComponentClass")
            Console.Error.WriteLine("classes: " & String.Join(",", Env.ClassList.Keys))
            Dim Motor = Env.GetClassByName("Motor")
            Console.Error.WriteLine("catalogue " & If(Motor.Catalogue Is Nothing, "none", Motor.Catalogue.Path) & " idx " & Motor.CatalogueIndexPropertyName)
            Console.Error.WriteLine("ITEMS " & String.Join(",", Editor.FormRibbon.RibbonTemplate.AllRibbonItemsByFunctionCall.Keys))
            Dim Xlsx = Path.Combine(Fixture.Folder, "parts.xlsx")
            Using Book As New ClosedXML.Excel.XLWorkbook
                Dim Sheet = Book.Worksheets.Add("Parts")
                Sheet.Cell("A1").Value = "Class" : Sheet.Cell("B1").Value = "ID" : Sheet.Cell("C1").Value = "Description"
                Sheet.Cell("A2").Value = "Motor" : Sheet.Cell("B2").Value = "M-100" : Sheet.Cell("C2").Value = "Small motor"
                Sheet.Cell("A3").Value = "Relay" : Sheet.Cell("B3").Value = "R-24" : Sheet.Cell("C3").Value = "24 V relay"
                Book.SaveAs(Xlsx)
            End Using
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Environments")
            Fixture.SelectInTree(Env)
            Fixture.FileAnswers.Enqueue(Xlsx)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportCatalogueFromExcel")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            For Each F In Directory.GetFiles(Env.EnvironmentPath, "*", SearchOption.AllDirectories)
                Console.Error.WriteLine("F " & F)
            Next
            VeltaNoTestSession.Screenshot("/tmp/j13/class.png")
        End Using
    End Sub
End Class
