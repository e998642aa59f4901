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

End Class
