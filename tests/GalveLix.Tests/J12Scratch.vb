Imports ElviNo
Imports GalveLix

Public Class J12Scratch

    Shared Sub Log(S As String)
        Console.Error.WriteLine("J12: " & S)
    End Sub

    Shared Sub DumpRibbon(F As VeltaNoForm)
        For Each K In F.FormRibbon.RibbonTemplate.AllRibbonItemsByFunctionCall.Keys
            Log("item " & K)
        Next
    End Sub

    <Fact>
    Public Sub Explore()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Env = Session.Environment(True)
            Dim Q = Env.GetClassByName("Project").AddExplorerQuery("Sheet list", "GetAllSheets", "Sheets", "", True)
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).First
            For Each N In {"A3", "A4"}
                Dim S = VeltaNoWorkObject.CreateNewWorkObject(Project, N, Nothing, False)
                Log("sheet " & (S IsNot Nothing).ToString & " " & If(S Is Nothing, "", S.DisplayedLabel))
            Next
            Fixture.SelectInTree(Project)
            DumpRibbon(Editor)
            Try
                VeltaNoTestSession.RunRibbonFunction(Editor, "ExecuteQuery|Sheet list")
            Catch ex As Exception
                Log(ex.ToString)
            End Try
            Log("closed: " & String.Join(" | ", Fixture.ClosedWindows))
            Log("last stack: " & Session.LastStackTrace)
            VeltaNoTestSession.Screenshot("/tmp/j12/q.png")
        End Using
    End Sub
End Class
