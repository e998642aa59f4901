Imports System.Reflection
Imports ElviNo

''' <summary>
''' The kernel's object model as the editor's jobs use it: the keyed dictionaries' signatures, an
''' add-on closing its function calls, and a dimension made with its points.
''' </summary>
<Collection("VeltaNoGlobalStuff.Session")>
Public Class ObjectModelTests

    ''' <summary>Objects with their own IDs, made under a session of which only VeltaNoObject's constructor ran.</summary>
    Private Shared Function NewObjects(Count As Integer) As List(Of VeltaNoBaseObject)
        Dim Session As VeltaNoSession = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(VeltaNoSession)), VeltaNoSession)
        VeltaNoGlobalStuff.Session = Session
        Dim ObjectConstructor As ConstructorInfo = GetType(VeltaNoObject).GetConstructor(BindingFlags.Public Or BindingFlags.Instance, Nothing, {GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(String)}, Nothing)
        ObjectConstructor.Invoke(Session, New Object() {False, False, False, ""})
        Return Enumerable.Range(1, Count).Select(Function(Index) CType(New VeltaNoNumberingFormat(Session), VeltaNoBaseObject)).ToList
    End Function

    ''' <summary>
    ''' Links loaded at their saved positions (Position) leave gaps until the later ones come: the
    ''' signature lists the objects present, and follows a gap being filled.
    ''' </summary>
    <Fact>
    Public Sub SignatureListsThePositionedObjectsAcrossTheGaps()
        Dim Objects As List(Of VeltaNoBaseObject) = NewObjects(2)
        Dim Links As New VeltaNoDictionary
        Links.Position(Objects(1), 2)
        Assert.Equal(Objects(1).ID, Links.Signature)
        Links.Position(Objects(0), 0)
        Assert.Equal(Objects(0).ID & "|" & Objects(1).ID, Links.Signature)
    End Sub

    ''' <summary>An object leaving its clone family leaves the other members linked together, and none of them still holds it.</summary>
    <Fact>
    Public Sub ObjectLeavingItsCloneFamilyLeavesTheOthersTogether()
        Dim Objects As List(Of VeltaNoBaseObject) = NewObjects(4)
        For Each Clone As VeltaNoBaseObject In Objects.Skip(1)
            Objects(0).AddToSibblingFamily(Clone)
        Next
        Objects(0).RemoveFromCloneFamily()
        Assert.Empty(Objects(0).ClonedSiblings.List)
        Assert.Equal({Objects(2), Objects(3)}, Objects(1).ClonedSiblings.List)
        Assert.Equal({Objects(1)}, Objects(3).ClonedSiblings.List)
    End Sub

    ''' <summary>
    ''' An add-on that closes its call with ForceRefresh gets the full refresh: the classes waiting
    ''' for their property display are brought up to date in the editor.
    ''' </summary>
    <Fact>
    Public Sub AddOnCallClosedWithForceRefreshRefreshesTheEditor()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim AddOn As VeltaNoAddOn = Fixture.Session.Addon
            Assert.True(AddOn.InitialiseUserFunctionCall("AddOnCall"))
            Fixture.Session.ClassesToUpdateInUI.Add(Fixture.Session.Environment(True).GetClassByName("Project"), "")
            AddOn.CloseUserFunctionCall("AddOnCall", True)
            Assert.Equal(0, Fixture.Session.ClassesToUpdateInUI.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A dimension made with its points measures from its position to Point1, with its length text
    ''' at Point2, as one drawn with three clicks: it draws, and a window around the three is a
    ''' complete selection.
    ''' </summary>
    <Fact>
    Public Sub DimensionMadeWithItsPointsDrawsItsLengthAtPoint2()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet As VeltaNoSheet = Fixture.CreateSheet(Fixture.CreateProject())
            Dim Dimension As New VeltaNoDimensionObject(Sheet, New Point(5000, 5000), New Point(3000, 0), New Point(1500, -1000))
            Assert.Equal({New Point(5000, 5000), New Point(3000, 0)}, Dimension.ConstructionPoints.List.Cast(Of VeltaNoConstructionPoint).Select(Function(Point) Point.StoredPosition))
            Dim Text As VeltaNoTextObject = Assert.Single(Dimension.Children.List.OfType(Of VeltaNoTextObject))
            Assert.Equal(New Point(1500, -1000), Text.StoredPosition)
            Assert.EndsWith(" mm", Text.Value)

            Dim Context As New VeltaNoDictionary
            Context.Add(Sheet)
            Context.Add(Dimension)
            Using Image As New Bitmap(400, 400), Canvas As Graphics = Graphics.FromImage(Image)
                Dimension.Draw(Context, Canvas, 0.02F, False, Color.White)
            End Using
            Assert.Equal(VeltaNoGraphicalObject.SelectionAreaResults.Complete, Dimension.SelectionAreaHitTest(Context, New Rectangle(4000, 3000, 5000, 3000), False))
            ' Outbound arrows (and the dimension line's stubs) lie outside the extension line at X 5000.
            Dimension.ArrowDisplayType = VeltaNoDimensionObject.ArrowDisplayTypes.Outbound
            Dim Exported As List(Of VeltaNoExportedObject) = Dimension.GetExportedObjects(Context, New List(Of VeltaNoExportedObject))
            Assert.Equal(4550, Exported.OfType(Of VeltaNoExportedPolyLineObject).SelectMany(Function(Line) Line.Points).Min(Function(Point) Point.X))
            ' Its text right-aligned stays so after a reset of its graphical caches (as a font size change or an added child makes).
            Text.Alignment = VeltaNoTextObject.TextAlignments.Right
            Assert.Equal(VeltaNoTextObject.TextAlignments.Right, Text.Alignment)
            Text.ResetGraphicalCashes()
            Assert.Equal(VeltaNoTextObject.TextAlignments.Right, Text.Alignment)
        End Using
    End Sub

    ''' <summary>Exported shapes' angles and line widths saved under a comma-decimal culture read back under a point-decimal one, and the other way round.</summary>
    <Fact>
    Public Sub ExportedShapesReadTheirDecimalsSavedUnderAnotherCulture()
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            For Each Cultures As String() In {({"de-DE", "en-US"}), ({"en-US", "de-DE"})}
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(Cultures(0))
                Dim Saved As New IO.MemoryStream
                Dim Pts As New List(Of Point) From {New Point(1, 2)}
                Using Writer As New IO.StreamWriter(Saved)
                    Call New VeltaNoExportedTextObject(Pts, "A", "Arial", 20, 22.5F, VeltaNoTextObject.TextAlignments.Left, Color.Black, False, False, False, False).SaveToFile(Writer)
                    Call New VeltaNoExportedEllipsisObject(Pts, 4, 3, 22.5F, Color.Black, 1.5F, VeltaNoDrawingObject.LineStyles.Plain, False, Color.Black).SaveToFile(Writer)
                    Call New VeltaNoExportedArcObject(Pts, 4, 22.5F, 12.5F, Color.Black, 1.5F, VeltaNoDrawingObject.LineStyles.Plain).SaveToFile(Writer)
                    Call New VeltaNoExportedImageObject(Pts, 4, 3, 22.5F, "").SaveToFile(Writer)
                End Using
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(Cultures(1))
                Using Reader As New IO.StreamReader(New IO.MemoryStream(Saved.ToArray()))
                    Assert.Equal(22.5F, CType(VeltaNoExportedObject.GetObjectFromStream(Reader), VeltaNoExportedTextObject).Angle)
                    Dim Ellipse As VeltaNoExportedEllipsisObject = CType(VeltaNoExportedObject.GetObjectFromStream(Reader), VeltaNoExportedEllipsisObject)
                    Assert.Equal({22.5F, 1.5F}, {Ellipse.Angle, Ellipse.LineWidth})
                    Dim Arc As VeltaNoExportedArcObject = CType(VeltaNoExportedObject.GetObjectFromStream(Reader), VeltaNoExportedArcObject)
                    Assert.Equal({22.5F, 12.5F, 1.5F}, {Arc.StartAngle, Arc.SweepAngle, Arc.LineWidth})
                    Assert.Equal(22.5F, CType(VeltaNoExportedObject.GetObjectFromStream(Reader), VeltaNoExportedImageObject).Angle)
                End Using
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    ''' <summary>
    ''' Queries on two linked sheets: a test comparing two quoted values reads each, and a recursive
    ''' query over links in both directions ends, each sheet found once on its way.
    ''' </summary>
    <Fact>
    Public Sub QueriesReadEachQuotedValueAndFollowLinksBack()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim First As VeltaNoSheet = Fixture.CreateSheet(Project), Second As VeltaNoSheet = Fixture.CreateSheet(Project)
            Assert.Equal("yes", First.ExecuteQuery("IF(Test:""Yes""=""Yes"";True:""yes"";False:""no"")", VeltaNoQueryResult.GetBlankQueryResult())(True))
            First.LinkWith(Second, "CorrespondsTo")
            Assert.Equal({Second, First}, First.ExecuteQuery("GetLinkedObjects(Recurse:TRUE)", VeltaNoQueryResult.GetBlankQueryResult()).ResultList)
        End Using
    End Sub

    ''' <summary>A reference property set to an object of its project follows a new target and is cleared.</summary>
    <Fact>
    Public Sub ReferencePropertyIsRetargetedAndCleared()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim First As VeltaNoSheet = Fixture.CreateSheet(Project), Second As VeltaNoSheet = Fixture.CreateSheet(Project)
            Dim Definition As VeltaNoPropertyDefinition = Project.Class.AddPropertyDefinition("Main sheet", VeltaNoSetting.Types.VeltaNoObject)
            Dim Reference As VeltaNoProperty = CType(Definition.SetValue(Project, First.HierarchicalPathByString), VeltaNoProperty)
            Assert.Equal(First.HierarchicalPathByString, Reference.GetValue(Project))
            Reference.SetValue(Project, Second.HierarchicalPathByString)
            Assert.Equal(Second.HierarchicalPathByString, Reference.GetValue(Project))
            Reference.SetValue(Project, "")
            Assert.Equal("", Reference.GetValue(Project))
        End Using
    End Sub

    ''' <summary>A project keeps the library chosen for it: saved and opened at the next start, it reads that library, not the environment's default.</summary>
    <Fact>
    Public Sub ProjectReopensWithItsOwnLibrary()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            Dim Project As VeltaNoWorkObject = Fixture.CreateProject()
            Dim Chosen As VeltaNoLibrary = Session.Environment(True).GetLibraryByName("IEC Symbol library")
            Assert.NotSame(Chosen, Project.CurrentLibrary)
            Project.CurrentLibrary = Chosen
            Fixture.SelectInTree(Project)
            Fixture.FileAnswers.Enqueue(Path.Combine(Fixture.Folder, "Beta.VeltaNoFile"))
            VeltaNoTestSession.RunRibbonFunction(Editor, "SaveAs")
            ' The session's default library then set back to the first (as the quick setup sets it).
            Session.DefaultLibrary = VeltaNoStandardEnvironment.LibraryNames(0)
            Dim Reopened As VeltaNoWorkObject = Assert.Single(Fixture.Restart().GetProjects().Cast(Of VeltaNoWorkObject))
            Assert.Equal(Chosen.Name, Reopened.CurrentLibrary.Name)
        End Using
    End Sub

End Class
