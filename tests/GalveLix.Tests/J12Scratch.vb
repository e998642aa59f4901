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
            Fixture.Session.Environment(True).GetClassByName("Project").AddExplorerQuery("Location list", "GetAllLocations", "Locations of the project", "", True)
            Dim Editor As VeltaNoEditorForm = Fixture.OpenEditor()
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).Single
            For Each Location As Integer In {1, 2}
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Location")
            Next
            Fixture.SelectInTree(Project)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ExecuteQuery|Location list")
            Dim Tab As VeltaNoView = Fixture.Editor.MainEditorContainer.ViewTray.ActiveView
            Tab.TreeView.RootRow.SubRowsExpanded = True
            Application.DoEvents()
            Dim Grid = Tab.TreeView.RootRow.ExecutedQueries.Single
            For Each Col In Grid.Columns.Values
                Log("col " & Col.Name & " " & Col.Left & "," & Col.Top & " " & Col.Width & "x" & Col.Height & " idx " & Col.Index)
            Next
            Dim C = Grid.Columns.Values.First
            Click(C, Tab.TreeView)
            Log("over " & If(Tab.TreeView.MouseOverItem Is Nothing, "none", Tab.TreeView.MouseOverItem.GetType.Name))
            Log("selected " & String.Join(",", Editor.SelectedVeltaNoUIItems.InnerList.Select(Function(I) I.GetType.Name)))
            VeltaNoTestSession.Screenshot("/tmp/j12/cols.png")
        End Using
    End Sub

    Shared Sub Click(Item As IVeltaNoTreeViewItem, TreeView As VeltaNoTreeView)
        Dim Middle As New Point(Item.Left + Item.Width \ 2, Item.Top + Item.Height \ 2 - TreeView.VerticalOffSet)
        VeltaNoTestSession.Raise(TreeView, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Middle.X, Middle.Y, 0))
        VeltaNoTestSession.Raise(TreeView, "OnDoubleClick", EventArgs.Empty)
        Application.DoEvents()
    End Sub
End Class
