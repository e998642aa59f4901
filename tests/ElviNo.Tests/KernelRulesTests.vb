Imports ElviNo

''' <summary>
''' Rules of the kernel's own objects, run behind the licence check: an explorer query's options,
''' the exported drawing records written and read back, a failed load.
''' </summary>
<Collection("VeltaNoGlobalStuff.Session")>
Public Class KernelRulesTests

    ''' <summary>
    ''' "Show index as row value", read by the grid's row headers, follows the option once it has
    ''' been read: set on the query or on its setting (as the options grid sets it).
    ''' </summary>
    <Fact>
    Public Sub ShowIndexAsRowValueFollowsTheOptionAfterItWasRead()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Query As VeltaNoExplorerQuery = Session.Environment(True).GetClassByName("Component").AddExplorerQuery("Numbered parts", "GetChildren")
            Assert.False(Query.ShowIndexAsRowValue)
            Query.ShowIndexAsRowValue = True
            Assert.True(Query.ShowIndexAsRowValue)
            Query.GetSettingByName("Show index as row value")(True) = VeltaNoObject.cstVeltaNoFALSE
            Assert.False(Query.ShowIndexAsRowValue)
        End Using
    End Sub

    ''' <summary>
    ''' A filled spline written to the exported-objects text and read back keeps its fill and fill
    ''' colour, and the record after it still reads; a spline record written before (closed flag
    ''' last) still reads, unfilled, with the record after it.
    ''' </summary>
    <Fact>
    Public Sub ExportedSplineKeepsItsFillAndOldRecordsStillRead()
        Dim Points As New List(Of Point) From {New Point(0, 0), New Point(100, 50), New Point(200, 0)}
        Dim Circle As New VeltaNoExportedCircleObject(Points, 75, Color.Blue, 1, VeltaNoDrawingObject.LineStyles.Plain, False, Color.White)
        Dim Written As New IO.MemoryStream
        Using Writer As New IO.StreamWriter(Written)
            Dim Spline As New VeltaNoExportedSplineObject(Points, Color.Black, 2, VeltaNoDrawingObject.LineStyles.Plain, True, True, Color.Red)
            Spline.SaveToFile(Writer)
            Circle.SaveToFile(Writer)
        End Using
        Dim Old As New IO.MemoryStream
        Using Writer As New IO.StreamWriter(Old)
            Writer.WriteLine(GetType(VeltaNoExportedSplineObject).FullName)
            Writer.WriteLine("1")
            Writer.WriteLine("10") : Writer.WriteLine("20")
            Writer.WriteLine(Color.Black.ToArgb().ToString()) : Writer.WriteLine("2") : Writer.WriteLine(CInt(VeltaNoDrawingObject.LineStyles.Plain).ToString())
            Writer.WriteLine("True")
            Circle.SaveToFile(Writer)
        End Using

        For Each Stream As IO.MemoryStream In {Written, Old}
            Using Reader As New IO.StreamReader(New IO.MemoryStream(Stream.ToArray()))
                Dim Spline As VeltaNoExportedSplineObject = Assert.IsType(Of VeltaNoExportedSplineObject)(VeltaNoExportedObject.GetObjectFromStream(Reader))
                Dim ReadCircle As VeltaNoExportedCircleObject = Assert.IsType(Of VeltaNoExportedCircleObject)(VeltaNoExportedObject.GetObjectFromStream(Reader))
                Assert.True(Spline.Closed)
                Assert.Equal(Stream Is Written, Spline.Filled)
                Assert.Equal(If(Stream Is Written, Color.Red.ToArgb(), 0), Spline.FillColor.ToArgb())
                Assert.Equal(75, ReadCircle.Radius)
                Assert.True(Reader.EndOfStream)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A load of a file that cannot be read ends with the structure-changed flag down again; an
    ''' environment that cannot load is Nothing (its message closed, the session quits); a file whose
    ''' objects cannot be read loads as Nothing each time.
    ''' </summary>
    <Fact>
    Public Sub FailedLoadLeavesNoStructureChangeRaised()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Missing As String = Path.Combine(Fixture.Folder, "Missing.VeltaNoFile")
            Assert.Null(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, Missing))
            Assert.False(VeltaNoSession.DataStructureChanged)
            Assert.Null(Session.GetEnvironment("Missing Environment"))
            ' A file whose objects cannot be read: each load of it fails alike, with Nothing.
            Dim Corrupt As String = Path.Combine(Fixture.Folder, "Corrupt.VeltaNoFile")
            IO.File.WriteAllBytes(Corrupt, BitConverter.GetBytes(VeltaNoLoadedFile.cstCurrentFileVersion).Concat({CByte(1), CByte(2), CByte(3)}).ToArray())
            Assert.Null(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, Corrupt))
            For Each Attempt As Integer In {1, 2}
                Assert.Null(New VeltaNoLoadedFile(Corrupt).GetListOfPresetObjectsFromStream("", False))
            Next
        End Using
    End Sub

    ''' <summary>A project the session makes (CreateProject) is among the session's projects.</summary>
    <Fact>
    Public Sub CreatedProjectIsAmongTheSessionsProjects()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Project As VeltaNoProject = Session.CreateProject("Made")
            Assert.NotNull(Project)
            Assert.Contains(Of VeltaNoObject)(Project, Session.GetProjects())
        End Using
    End Sub

End Class
