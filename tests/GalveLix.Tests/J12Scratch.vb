Imports ElviNo
Imports GalveLix

Public Class J12Scratch

    Shared Sub Log(S As String)
        Console.Error.WriteLine("J12: " & S)
    End Sub

    Shared Sub Dump(R As GalveLix.VeltaNoGridRow, Indent As String)
        Log(Indent & "row " & If(R.SourceVeltaNoObject Is Nothing, "-", R.SourceVeltaNoObject.GetType.Name & " " & R.SourceVeltaNoObject.DisplayedLabel) & " q=" & R.ExecutedQueries.Count & " exp=" & R.SubRowsExpanded)
        For Each EQ In R.ExecutedQueries
            Log(Indent & " query " & EQ.SourceQuery.Name & " rows=" & EQ.Rows.Count & " type=" & EQ.RowDisplayType.ToString)
            For Each SR In EQ.Rows : Dump(SR, Indent & "  ") : Next
        Next
    End Sub

    Shared Sub Dbg(Editor As GalveLix.VeltaNoForm, F As String)
        Try
            Dim Ri = Editor.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(F)
            Log(F & " item " & (Ri IsNot Nothing) & " status " & Ri.Status.ToString)
            If Ri.CanToggle Then
                If Ri.Status = VeltaNoRibbonItem.Statuses.Inactive Then Ri.Status = VeltaNoRibbonItem.Statuses.Active Else Ri.Status = VeltaNoRibbonItem.Statuses.Inactive
            End If
            For Each C In Ri.CallerObjects
                Log("caller " & C.GetType.Name)
                C.ExecuteFunctionCall(Ri, True)
            Next
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Sub

    <Fact>
    Public Sub Explore()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Fixture.DialogHandler = Function(F As Form)
                                        If F.GetType.Name = "MessageBoxForm" Then
                                            For Each Fi In F.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                                If Fi.FieldType Is GetType(String) Then Log("msgbox " & Fi.Name & "=" & CStr(Fi.GetValue(F)))
                                            Next
                                        End If
                                        Return False
                                    End Function
            Dim Env = Session.Environment(True)
            Dim Q = Env.GetClassByName("Project").AddExplorerQuery("Location list", "GetAllLocations", "Locations", "", True)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).First
            For i = 1 To 2
                Fixture.SelectInTree(Project)
                VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Location")
            Next
            Log("children " & String.Join(",", Project.ChildrenWorkObjects.List.Cast(Of VeltaNoObject).Select(Function(P) P.GetType.Name & ":" & P.DisplayedLabel)))
            Fixture.SelectInTree(Project)
            Try
                VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|All Locations")
            Catch ex As Exception
                Log(ex.ToString)
            End Try
            Fixture.SelectInTree(Project)
            Log("has query " & Project.ExplorerQueries.ContainsKey("Location list"))
            Dbg(Editor, "ExecuteQuery|Location list")
            Dump(Editor.MainEditorContainer.MainView.TreeView.RootRow, "")
            Dim AV = Editor.MainEditorContainer.ViewTray.ActiveView
            Log("active view is main " & (AV Is Editor.MainEditorContainer.MainView) & " tree " & AV.TreeViewShown)
            AV.TreeView.RootRow.SubRowsExpanded = True
            Application.DoEvents()
            VeltaNoTestSession.Screenshot("/tmp/j12/grid.png")
            If AV.TreeViewShown Then Dump(AV.TreeView.RootRow, "AV ")
            Editor.SetRibbon()
            Fixture.FileAnswers.Enqueue("/tmp/j12/out.csv")
            Dbg(Editor, "CreateCSVExport")
            Log("csv: " & If(File.Exists("/tmp/j12/out.csv"), File.ReadAllText("/tmp/j12/out.csv"), "none"))
            Log("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Log("last stack: " & Session.LastStackTrace)
            VeltaNoTestSession.Screenshot("/tmp/j12/q.png")
        End Using
    End Sub
End Class
