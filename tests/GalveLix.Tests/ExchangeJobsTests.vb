Imports ElviNo

''' <summary>
''' Issue 14: DWG/DXF export and import, wiring import, packages, time machine and restart, run
''' from the editor behind the licence check.
''' </summary>
Public Class ExchangeJobsTests

    <Fact>
    Public Sub ScratchExport()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Assert.Single(Session.GetProjects().Cast(Of VeltaNoWorkObject))
            Console.Error.WriteLine("id prop: " & If(Project.CatalogueIDProperty Is Nothing, "none", Project.CatalogueIDProperty.Name & "=" & Project.CatalogueIDProperty.GetValue(Project, True)))
            Try
                Dim Sheet1 As VeltaNoObject = VeltaNoWorkObject.CreateNewWorkObject(Project, "A3", Nothing, False)
                Console.Error.WriteLine("sheet: " & If(Sheet1 Is Nothing, "nothing", Sheet1.GetType.Name))
                Dim L As New VeltaNoLineSegmentObject(Sheet1, New Point(1000, 1000), New Point(5000, 0))
                Console.Error.WriteLine("line ok")
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
            End Try
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
        End Using
    End Sub

End Class
