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
            Fixture.DialogHandler = Function(F As Form)
                                        File.AppendAllText("/tmp/j13/forms.txt", F.GetType.FullName & " " & F.Text & " modal=" & F.Modal & vbLf)
                                        For Each C As Control In F.Controls
                                            File.AppendAllText("/tmp/j13/forms.txt", "  " & C.GetType.FullName & " " & C.Text & vbLf)
                                        Next
                                        Return False
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportCatalogueFromExcel")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            For Each F In Directory.GetFiles(Env.EnvironmentPath, "*", SearchOption.AllDirectories)
                Console.Error.WriteLine("F " & F)
            Next
            VeltaNoTestSession.Screenshot("/tmp/j13/class.png")
        End Using
    End Sub
    '''<summary>Clicks a button of the program's message box (VeltaNoMessageBox) where it is drawn.</summary>
    Private Shared Function ClickMessageButton(Box As Form, PromptID As String) As Boolean
        Dim Tray As Object = Box.GetType.GetProperty("ButtonsTray", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Box)
        For Each Button As GalveLix.VeltaNoButton In Tray.Buttons
            If Button.PromptID = PromptID Then
                Dim Centre As New Point(Button.DisplayedArea.X + Button.DisplayedArea.Width \ 2, Button.DisplayedArea.Y + Button.DisplayedArea.Height \ 2)
                VeltaNoTestSession.Click(Box, Centre)
                Return True
            End If
        Next
        Return False
    End Function

    Shared Sub DumpRow(R As GalveLix.VeltaNoGridRow, Indent As String)
        Console.Error.WriteLine(Indent & "row " & If(R.SourceVeltaNoObject Is Nothing, "-", R.SourceVeltaNoObject.GetType.Name & " " & R.SourceVeltaNoObject.DisplayedLabel) & " q=" & R.ExecutedQueries.Count)
        For Each EQ In R.ExecutedQueries
            Console.Error.WriteLine(Indent & " query rows=" & EQ.Rows.Count & " res=" & If(EQ.QueryResult Is Nothing, -1, EQ.QueryResult.ResultList.Count) & " shown=" & EQ.HasBeenDisplayed & " " & EQ.SourceQuery.DisplayedLabel & " exp=" & R.SubRowsExpanded)
            For Each SR In EQ.Rows : DumpRow(SR, Indent & "  ") : Next
        Next
    End Sub

    <Fact>
    Public Sub ProbeCatalogue()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Env = Session.Environment(True)
            Fixture.Answers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateComponentClass")
            Fixture.Answers.Enqueue("Relay")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateComponentClass")
            Fixture.ExplorerAnswers.Enqueue("Motor")
            Dim N1 As Integer = 0
            Fixture.DialogHandler = Function(F As Form)
                                        If TypeOf F Is GalveLix.VeltaNoExplorerForm Then
                                            N1 += 1
                                            If N1 = 5 Then
                                                VeltaNoTestSession.Screenshot("/tmp/j13/openclass.png")
                                                DumpRow(CType(F, GalveLix.VeltaNoExplorerForm).MainView.TreeView.RootRow, "")
                                            End If
                                        End If
                                        Return False
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            Fixture.DialogHandler = Nothing
            Console.Error.WriteLine("active view root " & Editor.MainEditorContainer.ViewTray.ActiveView.RootObject.DisplayedLabel)
            Fixture.Answers.Enqueue("Power")
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreatePropertyDefinition")
            Dim Motor = Env.GetClassByName("Motor")
            Console.Error.WriteLine("Motor props " & String.Join(",", Motor.SpecificPropertyDefinitions.List.Cast(Of VeltaNoObject).Select(Function(D) D.DisplayedLabel)))
            Dim Xlsx = Path.Combine(Fixture.Folder, "parts.xlsx")
            Using Book As New ClosedXML.Excel.XLWorkbook
                Dim Sheet = Book.Worksheets.Add("Parts")
                Sheet.Cell("A1").Value = "Class" : Sheet.Cell("B1").Value = "ID" : Sheet.Cell("C1").Value = "Description" : Sheet.Cell("D1").Value = "Power"
                Sheet.Cell("A2").Value = "Motor" : Sheet.Cell("B2").Value = "M-100" : Sheet.Cell("C2").Value = "Small motor" : Sheet.Cell("D2").Value = "5 kW"
                Sheet.Cell("A3").Value = "Relay" : Sheet.Cell("B3").Value = "R-24" : Sheet.Cell("C3").Value = "24 V relay"
                Book.SaveAs(Xlsx)
            End Using
            Fixture.SelectInTree(Session)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Environments")
            Fixture.SelectInTree(Env)
            Fixture.FileAnswers.Enqueue(Xlsx)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ImportCatalogueFromExcel")
            Fixture.ExplorerAnswers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenClass")
            Fixture.ExplorerAnswers.Enqueue("Relay")
            Fixture.DialogHandler = Function(F As Form) TypeOf F Is GalveLix.VeltaNoMessageBox AndAlso F.Visible AndAlso ClickMessageButton(F, "Yes")
            For Each T In Editor.MainEditorContainer.ViewTray.ViewTabTray.Tabs
                Console.Error.WriteLine("BEFORE TAB " & T.RootObject.DisplayedLabel & " active " & T.IsActiveTab)
                Dim L = T.RootObject.DisplayedLabel
                AddHandler T.View.Disposed, Sub() Console.Error.WriteLine("DISPOSED " & L & System.Environment.StackTrace)
            Next
            VeltaNoTestSession.RunRibbonFunction(Editor, "MergeClasses")
            Fixture.DialogHandler = Nothing
            For Each T In Editor.MainEditorContainer.ViewTray.ViewTabTray.Tabs
                Console.Error.WriteLine("TAB view " & If(T.RootObject Is Nothing, "-", T.RootObject.DisplayedLabel) & T.IsActiveTab & (T.View IsNot Nothing) & " tree " & (T.View IsNot Nothing AndAlso T.View.TreeView IsNot Nothing) & " root " & (T.View IsNot Nothing AndAlso T.View.TreeView IsNot Nothing AndAlso T.View.TreeView.RootRow IsNot Nothing) & " src " & (T.View IsNot Nothing AndAlso T.View.TreeView IsNot Nothing AndAlso T.View.TreeView.RootRow IsNot Nothing AndAlso T.View.TreeView.RootRow.SourceVeltaNoObject IsNot Nothing) & " ui " & (T.View IsNot Nothing AndAlso T.View.ParentVeltaNoUI IsNot Nothing))
            Next
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Console.Error.WriteLine("classes: " & String.Join(",", Env.ClassList.Keys))
            For Each F In Directory.GetFiles(Env.EnvironmentPath & "/Catalogue", "*", SearchOption.AllDirectories)
                Console.Error.WriteLine("F " & F)
            Next
            Fixture.ClosedWindows.Clear()
            Fixture.ExplorerAnswers.Enqueue("Motor")
            VeltaNoTestSession.RunRibbonFunction(Editor, "BrowseClassCatalogue")
            Console.Error.WriteLine("active view root " & Editor.MainEditorContainer.ViewTray.ActiveView.RootObject.DisplayedLabel)
            VeltaNoTestSession.Screenshot("/tmp/j13/browse.png")
            Fixture.ExplorerAnswers.Enqueue("Motor")
            Dim QR = Motor.ExecuteQuery("GetCatalogueContent", New VeltaNoQueryResult)
            Console.Error.WriteLine("CAT " & String.Join(",", QR.ResultList.Cast(Of VeltaNoObject).Select(Function(O) O.GetType.Name & ":" & O.DisplayedLabel & ":" & O.Displayed)))
            Fixture.ExplorerAnswers.Enqueue("M-100")
            Dim Shots As Integer = 0
            Fixture.DialogHandler = Function(F As Form)
                                        If TypeOf F Is GalveLix.VeltaNoExplorerForm Then
                                            Shots += 1
                                            If Shots = 12 Then
                                                VeltaNoTestSession.Screenshot("/tmp/j13/catexp.png")
                                                DumpRow(CType(F, GalveLix.VeltaNoExplorerForm).MainView.TreeView.RootRow, "")
                                                CType(F, GalveLix.VeltaNoExplorerForm).MainView.TreeView.RootRow.SubRowsExpanded = True
                                                DumpRow(CType(F, GalveLix.VeltaNoExplorerForm).MainView.TreeView.RootRow, "")
                                            End If
                                        End If
                                        Return False
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "OpenCataloguePart")
            Console.Error.WriteLine("active view root " & Editor.MainEditorContainer.ViewTray.ActiveView.RootObject.DisplayedLabel)
            VeltaNoTestSession.RunRibbonFunction(Editor, "EditManufacturersList")
            Console.Error.WriteLine("active view root " & Editor.MainEditorContainer.ViewTray.ActiveView.RootObject.DisplayedLabel)
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            VeltaNoTestSession.Screenshot("/tmp/j13/part.png")
        End Using
    End Sub
    Private Shared Sub ClickOptionCheckBox(Editor As GalveLix.VeltaNoEditorForm, TheOption As VeltaNoOption)
        Dim Tree = Editor.MainEditorContainer.OptionsView.TreeView
        Dim Row = FindRowOf(Tree.RootRow, TheOption)
        Dim Area As Rectangle = GetType(GalveLix.VeltaNoGridRowHeader).GetProperty("CheckBoxIconArea", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Row.RowHeader)
        Console.Error.WriteLine("checkbox " & Area.ToString)
        VeltaNoTestSession.Click(Tree, New Point(Area.X + Area.Width \ 2, Area.Y + Area.Height \ 2))
    End Sub

    Private Shared Function FindRowOf(Row As GalveLix.VeltaNoGridRow, Source As VeltaNoObject) As GalveLix.VeltaNoGridRow
        If Row.SourceVeltaNoObject Is Source Then Return Row
        If Row.ExecutedQueries.Count > 0 Then Row.SubRowsExpanded = True
        For Each Query In Row.ExecutedQueries
            For Each SubRow In Query.Rows
                Dim Found = FindRowOf(SubRow, Source)
                If Found IsNot Nothing Then Return Found
            Next
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub ProbeOptions()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Fixture.SelectInTree(Project)
            Console.Error.WriteLine("ITEMS " & String.Join(",", Editor.FormRibbon.RibbonTemplate.AllRibbonItemsByFunctionCall.Keys))
            Dim Tools = Project.ChildConfigurationTools
            Console.Error.WriteLine("tools " & (Tools IsNot Nothing) & " rev " & If(Tools Is Nothing OrElse Tools.CurrentRevision Is Nothing, "-", Tools.CurrentRevision.DisplayedLabel & " " & Tools.CurrentRevision.Status.ToString))
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateOption")
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateOption")
            Dim Options = Tools.BaseLineOption.SubOptions.List.Cast(Of VeltaNoOption).ToList
            Console.Error.WriteLine("options " & String.Join(",", Options.Select(Function(O) O.DisplayedLabel & ":" & O.IsActive)))
            ClickOptionCheckBox(Editor, Options(0))
            Console.Error.WriteLine("options " & String.Join(",", Options.Select(Function(O) O.DisplayedLabel & ":" & O.IsActive)))
            Fixture.SelectInTree(Project)
            Fixture.DialogHandler = Function(F As Form)
                                        If TypeOf F Is GalveLix.VeltaNoExplorerForm Then VeltaNoTestSession.RunRibbonFunction(CType(F, GalveLix.VeltaNoForm), "ValidateSelection") : Return True
                                        Return False
                                    End Function
            VeltaNoTestSession.RunRibbonFunction(Editor, "StoreConfiguration")
            Fixture.DialogHandler = Nothing
            Dim Stored = Tools.Children.List.OfType(Of VeltaNoStoredConfiguration).ToList
            Console.Error.WriteLine("stored " & Stored.Count & " " & String.Join(",", Stored.Select(Function(O) O.DisplayedLabel)))
            ClickOptionCheckBox(Editor, Options(0))
            ClickOptionCheckBox(Editor, Options(1))
            Console.Error.WriteLine("options " & String.Join(",", Options.Select(Function(O) O.DisplayedLabel & ":" & O.IsActive)))
            If Stored.Count > 0 Then
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Stored configurations")
                Fixture.SelectInTree(Stored(0))
                VeltaNoTestSession.RunRibbonFunction(Editor, "LoadConfiguration")
                Console.Error.WriteLine("options " & String.Join(",", Options.Select(Function(O) O.DisplayedLabel & ":" & O.IsActive)))
            End If
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            VeltaNoTestSession.Screenshot("/tmp/j13/options.png")
        End Using
    End Sub
    <Fact>
    Public Sub ProbeRevisions()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Tools = Project.ChildConfigurationTools
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Revisions")
            Dim First = Tools.CurrentRevision
            Console.Error.WriteLine("rev " & First.DisplayedLabel & " closed " & String.Join("|", Fixture.ClosedWindows))
            Tools = Project.ChildConfigurationTools
            First = Tools.CurrentRevision
            EditCell(Editor, First, "Approved by", "J. Smith")
            EditCell(Editor, First, "Description", "First issue")
            EditCell(Editor, First, "Status", "Closed")
            Console.Error.WriteLine("rev " & First.DisplayedLabel & " lock " & First.IsObjectRevisionLocked(Tools, False).ToString)
            Console.Error.WriteLine("rev " & First.DisplayedLabel & " can " & Project.CanAddRevision & " last " & If(Tools.LastRevision Is Nothing, "-", Tools.LastRevision.DisplayedLabel) & " same " & (Tools.LastRevision Is First) & " kids " & Tools.Children.Count)
            Fixture.SelectInTree(Project)
            Console.Error.WriteLine("ITEMS " & String.Join(",", Editor.FormRibbon.RibbonTemplate.AllRibbonItemsByFunctionCall.Keys))
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateRevision")
            Console.Error.WriteLine("revs " & String.Join(",", Tools.AllRevisions.List.Cast(Of VeltaNoObject).Select(Function(R) R.DisplayedLabel)) & " current " & Tools.CurrentRevision.DisplayedLabel)
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Editor, "ResetRevisions")
            Console.Error.WriteLine("revs " & String.Join(",", Tools.AllRevisions.List.Cast(Of VeltaNoObject).Select(Function(R) R.DisplayedLabel)) & " current " & Tools.CurrentRevision.DisplayedLabel)
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
        End Using
    End Sub

    ''' <summary>Types a value into an object's property cell in the editor's tree, as the user does.</summary>
    Private Shared Sub EditCell(Editor As GalveLix.VeltaNoEditorForm, Source As VeltaNoObject, PropertyName As String, Value As String)
        Dim Row = FindRowOf(Editor.MainEditorContainer.MainView.TreeView.RootRow, Source)
        Row.FieldsExpanded = True
        Dim Cell = Row.GetCellFromValueHolderName(PropertyName)
        Console.Error.WriteLine("cell " & (Cell IsNot Nothing) & " ro " & (Cell IsNot Nothing AndAlso Cell.ReadOnly) & " cells " & String.Join(",", Row.Cells.Select(Function(C) C.SourceVeltaNoValueHolder.Name)))
        Cell.ShowTextValueEditor()
        Dim ValueEditor = Editor.MainEditorContainer.MainView.TreeView.TextValueEditor
        Console.Error.WriteLine("vis " & ValueEditor.Visible & " text " & ValueEditor.TextBox.Text)
        ValueEditor.TextBox.Text = Value
        ValueEditor.Hide()
        Application.DoEvents()
        Console.Error.WriteLine("after vis " & ValueEditor.Visible & " cancel " & ValueEditor.Cancel & " val " & Cell.SourceVeltaNoValueHolder.GetValue(Source, True))
    End Sub
End Class
