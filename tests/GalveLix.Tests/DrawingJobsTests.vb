' Drives the drawing editor the way a user would, through a VeltaNoTestSession. Each test starts
' the session, opens the editor and a sheet tab, then calls ribbon functions by name and raises
' mouse, wheel and key events on the graphical display or the editor form. Shared helpers convert
' display pixels to sheet positions (Model), read a shape's stored construction points (Points)
' and find the single object a command added (Added). Modal dialogs are answered through the
' fixture's DialogHandler, which receives each dialog and returns whether it handled it.
' AssertUndoRedo leaves each checked command undone, so later steps in a test start from the
' earlier state. Answers and FileAnswers must be queued before the command that asks for them.
Imports ElviNo
Imports GalveLix

''' <summary>
''' Drawing and editing on a sheet, run from the editor behind the licence check through
''' the ribbon and the graphical display's mouse and key handlers.
''' </summary>
Public Class DrawingJobsTests

    ''' <summary>A project with an A3 sheet opened in a tab, as the grid's "New sheet" opens it.</summary>
    Private Shared Function OpenSheet(Fixture As VeltaNoTestSession, Optional SizeName As String = "A3") As VeltaNoSheet
        ' A project is created through the ribbon only when the session has none, so a second call
        ' (as in the tabs test) puts its sheet in the same first project.
        If Fixture.Session.GetProjects().Count = 0 Then VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateSubItem|Project")
        ' The sheet is parented to the first project; SizeName picks its paper size and defaults
        ' to "A3".
        Dim Sheet As New VeltaNoSheet(Fixture.Session.GetProjects().Cast(Of VeltaNoWorkObject).First, SizeName)
        ' The sheet's root editor item is marked selected. The paste steps below repeat this
        ' before Paste so that the pasted object lands on the sheet.
        Fixture.Editor.MainEditorContainer.ViewTray.AddView(Sheet, False).GraphicalDisplay.RootGraphicalEditorItem.Selected = True
        ' Lets the new tab's pending window messages run before the test sends events to its
        ' display.
        Application.DoEvents()
        Return Sheet
    End Function

    ''' <summary>
    ''' Button defaults to None, a plain hover; Drag passes Left for moves with the button held.
    ''' Raise calls the protected handler by name, so the real cursor never moves.
    ''' </summary>
    Private Shared Sub Move(Display As Control, P As Point, Optional Button As MouseButtons = MouseButtons.None)
        VeltaNoTestSession.Raise(Display, "OnMouseMove", New MouseEventArgs(Button, 0, P.X, P.Y, 0))
    End Sub

    ''' <summary>Press, drag (the control captures the mouse as WinForms does) and release.</summary>
    Private Shared Sub Drag(Display As Control, P0 As Point, P1 As Point)
        ' The hover at P0 comes before the press, as a real pointer would arrive there first.
        Move(Display, P0)
        VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, P0.X, P0.Y, 0))
        ' Capture is set by hand because raising OnMouseDown directly bypasses the capture
        ' WinForms would take itself.
        Display.Capture = True
        ' Four moves at quarter steps, using integer division. From (100,120) to (140,160) they
        ' are (110,130), (120,140), (130,150) and (140,160), so the last move always lands exactly
        ' on P1.
        For i = 1 To 4
            Move(Display, New Point(P0.X + (P1.X - P0.X) * i \ 4, P0.Y + (P1.Y - P0.Y) * i \ 4), MouseButtons.Left)
        Next
        Display.Capture = False
        ' The release is raised at P1 after capture ends, which completes the drag the display saw
        ' begin at P0.
        VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, P1.X, P1.Y, 0))
        Application.DoEvents()
    End Sub

    ''' <summary>Selection mode, the mouse comes from elsewhere and clicks an object.</summary>
    Private Shared Sub SelectAt(Fixture As VeltaNoTestSession, P As Point)
        ' Selection mode first, so the click selects an object instead of adding a point to a
        ' drawing tool that is still active.
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
        ' The hover at (2,2) makes the click's own move to P a real change of position, wherever
        ' the previous test step left the pointer.
        Move(Fixture.Display(), New Point(2, 2))
        VeltaNoTestSession.Click(Fixture.Display(), P)
    End Sub

    Private Shared Sub Key(Target As Form, KeyCode As Keys)
        ' A full keystroke, down then up, raised on a form rather than on the display, so the
        ' editor's key handling receives it.
        VeltaNoTestSession.Raise(Target, "OnKeyDown", New KeyEventArgs(KeyCode))
        VeltaNoTestSession.Raise(Target, "OnKeyUp", New KeyEventArgs(KeyCode))
        Application.DoEvents()
    End Sub

    ''' <summary>The sheet position a click at a display pixel stands for.</summary>
    Private Shared Function Model(Display As VeltaNoGraphicalDisplay, P As Point) As Point
        ' Tests compare stored positions with this value rather than with raw pixels, so the
        ' checks hold at whatever zoom the display opens with.
        Return Display.RootGraphicalEditorItem.GetScaledMousePosition(P, True)
    End Function

    Private Shared Function Points(Shape As VeltaNoGraphicalObject) As List(Of Point)
        ' Returns each construction point's StoredPosition in list order. The primitives test
        ' expects the first to be on the sheet and the rest to be relative to it.
        Return Shape.ConstructionPoints.List.Cast(Of VeltaNoConstructionPoint).Select(Function(Point) Point.StoredPosition).ToList
    End Function

    Private Shared Function Added(Sheet As VeltaNoSheet, Before As List(Of VeltaNoObject)) As VeltaNoGraphicalObject
        ' Diffs the sheet's children against the Before snapshot. Assert.Single fails when the
        ' command added no graphical object or more than one; added children that are not
        ' graphical objects are filtered out by OfType.
        Return Assert.Single(Sheet.Children.List.Cast(Of VeltaNoObject).Except(Before).OfType(Of VeltaNoGraphicalObject))
    End Function

    ''' <summary>Answers the text dialog (explorer on the new text) by typing a value in its cell.</summary>
    Private Shared Function TypeTextValue(Value As String) As Func(Of Form, Boolean)
        Return Function(Dialog As Form)
                   ' Any other dialog returns False so the fixture can treat it otherwise; only an
                   ' explorer whose root row holds a text object is answered.
                   Dim Explorer = TryCast(Dialog, VeltaNoExplorerForm)
                   If Explorer Is Nothing OrElse TypeOf Explorer.MainView.TreeView.RootRow.SourceVeltaNoObject IsNot VeltaNoTextObject Then Return False
                   Try
                       Dim Row = Explorer.MainView.TreeView.RootRow
                       ' The fields must be expanded before the "Value" cell can be looked up, and
                       ' its text editor is opened before its TextBox is written.
                       Row.FieldsExpanded = True
                       Row.GetCellFromValueHolderName("Value").ShowTextValueEditor()
                       Explorer.MainView.TreeView.TextValueEditor.TextBox.Text = Value
                       ' The value is typed, then the editor is hidden as leaving the cell would
                       ' do, and the row is selected so that ValidateSelection acts on it.
                       Explorer.MainView.TreeView.TextValueEditor.Hide()
                       Row.Selected = True
                   Catch ex As Exception
                       ' If any step above throws, the validation below is skipped for this call.
                       Return True ' the rows come a few ticks after the dialog opens
                   End Try
                   ' The ribbon call goes to the explorer form itself, not to the main editor.
                   VeltaNoTestSession.RunRibbonFunction(Explorer, "ValidateSelection")
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Runs each of the twelve drawing tools in the table once on one sheet. For each tool it
    ''' checks the new object's type, class name, finished state and stored points against the
    ''' clicks, plus the extra rules that apply to dimensions, images and text.
    ''' </summary>
    <Fact>
    Public Sub PrimitivesLandOnTheSheetWithTheClickedPoints()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Display = Fixture.Display()
            ' A blank 40 by 20 bitmap serves as the picture CreateImage asks for. Its 2:1 shape is
            ' why only the X of the image's second corner is checked below.
            Dim ImageFile = Path.Combine(Fixture.Folder, "Logo.png")
            Using Picture As New Bitmap(40, 20)
                Picture.Save(ImageFile)
            End Using
            ' Queued before the loop, so the file dialog opened by CreateImage takes this path.
            Fixture.FileAnswers.Enqueue(ImageFile)
            ' The handler stays set for the whole loop, but only the text tool's explorer matches
            ' it.
            Fixture.DialogHandler = TypeTextValue("Pump 1")
            ' Function call, clicks, class, type; a negative count ends with a double-click.
            Dim Primitives = {Tuple.Create("CreateLineSegment", 2, "Line Segment", GetType(VeltaNoLineSegmentObject)),
                              Tuple.Create("CreateRectangle", 2, "Rectangle object", GetType(VeltaNoRectangleObject)),
                              Tuple.Create("CreateCircleDiameter", 2, "Circle (diameter)", GetType(VeltaNoCircleDiameterObject)),
                              Tuple.Create("CreateCircleRadius", 2, "Circle (radius)", GetType(VeltaNoCircleRadiusObject)),
                              Tuple.Create("CreatePolyline", -3, "Polyline", GetType(VeltaNoPolylineObject)),
                              Tuple.Create("CreateSpline", -3, "Spline", GetType(VeltaNoSplineObject)),
                              Tuple.Create("CreateArc", 3, "Arc", GetType(VeltaNoArcObject)),
                              Tuple.Create("CreateEllipse", 2, "Ellipse", GetType(VeltaNoEllipseObject)),
                              Tuple.Create("CreateText", 1, "Text", GetType(VeltaNoTextObject)),
                              Tuple.Create("CreateImage", 2, "Image object", GetType(VeltaNoImageObject)),
                              Tuple.Create("CreateDimension", 3, "Dimension", GetType(VeltaNoDimensionObject)),
                              Tuple.Create("CreateRevisionCloud", -3, "Revision cloud", GetType(VeltaNoRevisionCloud))}
            ' Index places shapes four to a row, 130 px apart. For example, index 5 gives column 1
            ' and row 1, so its origin is (150,150).
            For Index = 0 To Primitives.Length - 1
                Dim Primitive = Primitives(Index)
                ' Snapshot of the sheet's children before the tool runs, so Added can single out
                ' the new shape.
                Dim Before = Sheet.Children.List.Cast(Of VeltaNoObject).ToList
                Dim Origin As New Point(20 + (Index Mod 4) * 130, 20 + (Index \ 4) * 130)
                ' The first |count| of three candidate points are used. For origin (20,20), a
                ' two-click tool clicks (20,20) and then (110,50); the negative counts use all
                ' three before the double-click.
                Dim Clicks = {New Point(Origin.X, Origin.Y), New Point(Origin.X + 90, Origin.Y + 30), New Point(Origin.X + 40, Origin.Y + 100)}.Take(Math.Abs(Primitive.Item2)).ToList
                VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, Primitive.Item1)
                For Each Click In Clicks
                    VeltaNoTestSession.Click(Display, Click)
                Next
                ' Negative counts finish with a double-click at a point past the last click. The
                ' pointer is moved there first, and no single click is sent at that point.
                If Primitive.Item2 < 0 Then
                    Move(Display, New Point(Origin.X + 100, Origin.Y + 110))
                    VeltaNoTestSession.Raise(Display, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, Origin.X + 100, Origin.Y + 110, 0))
                End If

                Dim Shape = Added(Sheet, Before)
                Assert.IsType(Primitive.Item4, Shape)
                Assert.Equal(Primitive.Item3, Shape.Class.Name)
                ' InCreation being False shows the tool closed the shape rather than leaving it
                ' half drawn.
                Assert.False(Shape.InCreation)
                ' The first point is on the sheet, the others relative to it.
                Dim Expected = Clicks.Select(Function(Click, i) If(i = 0, Model(Display, Click), New Point(Model(Display, Click).X - Model(Display, Clicks(0)).X, Model(Display, Click).Y - Model(Display, Clicks(0)).Y))).ToList
                Select Case Primitive.Item1
                    Case "CreateDimension"
                        ' The third click places the measured length text.
                        Assert.Equal(Expected.Take(2), Points(Shape))
                        ' The dimension must hold exactly one text child, and the third expected
                        ' point, already relative, is that text's position.
                        Dim Text = Assert.Single(Shape.Children.List.OfType(Of VeltaNoTextObject))
                        Assert.Equal(Expected(2), Text.StoredPosition)
                        Assert.EndsWith(" mm", Text.Value)
                    Case "CreateImage"
                        ' The second corner follows the picture's 2:1 ratio.
                        Assert.Equal(Expected(0), Points(Shape)(0))
                        Assert.Equal(Expected(1).X, Points(Shape)(1).X)
                        ' The image path is stored with a leading slash, and the picture must
                        ' exist under that name in the sheet environment's images folder.
                        Assert.Equal("/Logo.png", CType(Shape, VeltaNoImageObject).ImagePath)
                        Assert.True(File.Exists(Sheet.Environment(True).ImagesPath & "/Logo.png"))
                    Case Else
                        ' Every other tool must store exactly the clicked points, in click order,
                        ' with none extra.
                        Assert.Equal(Expected, Points(Shape))
                End Select
                ' The value comes from the TypeTextValue handler set before the loop.
                If Primitive.Item1 = "CreateText" Then Assert.Equal("Pump 1", CType(Shape, VeltaNoTextObject).Value)
            Next
            ' The screenshot is only saved for inspection; nothing is asserted on it.
            VeltaNoTestSession.Screenshot(Path.Combine(Path.GetTempPath(), "DrawingJobs-primitives.png"))
        End Using
    End Sub

    ''' <summary>An arc whose three clicks lie in a row is drawn as the line from the first to the last.</summary>
    <Fact>
    Public Sub AnArcClickedInARowIsDrawnAsItsLine()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateArc")
            For Each Click In {New Point(100, 200), New Point(160, 200), New Point(220, 200)}
                VeltaNoTestSession.Click(Fixture.Display(), Click)
            Next
            Dim Arc = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoArcObject))
            ' The three clicks lie on y = 200. DisplayedArea is expected to start at (0,0) with
            ' zero height, and its width is the last point's X, which is relative to the first
            ' point.
            Assert.Equal(New Rectangle(0, 0, Points(Arc)(2).X, 0), Arc.DisplayedArea)
            ' A finished arc keeps its three points: deleting its last one is refused.
            CType(Arc.ConstructionPoints.List(2), VeltaNoConstructionPoint).DeleteObject()
            ' The count stays 3 after DeleteObject on the third point.
            Assert.Equal(3, Arc.ConstructionPoints.Count)
        End Using
    End Sub

    ''' <summary>Draws two rectangles by their corners (display pixels).</summary>
    Private Shared Function TwoRectangles(Fixture As VeltaNoTestSession, Sheet As VeltaNoSheet) As VeltaNoRectangleObject()
        ' Clicks are taken in pairs: (100,100)-(160,140) makes the first rectangle and
        ' (250,100)-(300,160) the second. Later tests click (100,120) and (250,130), which lie on
        ' their left edges.
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateRectangle")
        For Each Corner In {New Point(100, 100), New Point(160, 140), New Point(250, 100), New Point(300, 160)}
            VeltaNoTestSession.Click(Fixture.Display(), Corner)
        Next
        ' Ends in selection mode and returns the rectangles in the sheet's child order; callers
        ' take index 0 as the first one drawn.
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
        Return Sheet.Children.List.OfType(Of VeltaNoRectangleObject).ToArray
    End Function

    ''' <summary>Undo gives back the state before the command, redo the state after it.</summary>
    Private Shared Sub AssertUndoRedo(Fixture As VeltaNoTestSession, Before As Object, After As Func(Of Object))
        ' Done is read after the command has run, and the command must have changed the value.
        ' Values are compared with Assert.Equal, which is why callers pass point lists joined into
        ' strings.
        Dim Done = After()
        Assert.NotEqual(Before, Done)
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Undo")
        Assert.Equal(Before, After())
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Redo")
        Assert.Equal(Done, After())
        ' The final Undo leaves the value at Before. For example, Start stays the baseline for
        ' both movement checks in the mouse and keys test.
        VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Undo")
    End Sub

    Private Shared Function Selected(Fixture As VeltaNoTestSession) As List(Of VeltaNoObject)
        ' Maps the editor's selected UI items to their source objects in the editor's order;
        ' callers use Single or sort the list before comparing.
        Return Fixture.Editor.SelectedVeltaNoUIItems.InnerList.Cast(Of ElviNo.VeltaNoInterfaces.IVeltaNoUIItem).Select(Function(Item) Item.SourceVeltaNoObject).ToList
    End Function

    ''' <summary>
    ''' Selects the first rectangle by a click on its edge and moves it by a drag and by an arrow
    ''' key, with undo and redo checked after each. It then selects both rectangles with a rubber
    ''' band.
    ''' </summary>
    <Fact>
    Public Sub ObjectsAreSelectedAndMovedWithMouseAndKeys()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Display = Fixture.Display()
            Dim Rectangles = TwoRectangles(Fixture, Sheet)
            Dim First = Rectangles(0)
            ' Start is taken before any move. Each AssertUndoRedo ends undone, so both movement
            ' checks compare against this same value.
            Dim Start = First.StoredPosition

            ' A click on its edge selects one; a drag moves it.
            SelectAt(Fixture, New Point(100, 120))
            Assert.Same(First, Assert.Single(Selected(Fixture)))
            Drag(Display, New Point(100, 120), New Point(140, 160))
            ' The drag goes down and right on the display. The assertion expects the stored X to
            ' grow and the stored Y to fall, so display Y and stored Y run in opposite directions.
            Assert.True(First.StoredPosition.X > Start.X AndAlso First.StoredPosition.Y < Start.Y)
            AssertUndoRedo(Fixture, Start, Function() First.StoredPosition)

            ' The arrow keys move the selection by the smallest step.
            SelectAt(Fixture, New Point(100, 120))
            Key(Fixture.Editor, Keys.Right)
            Assert.True(First.StoredPosition.X > Start.X)
            ' One Right key press may change X only.
            Assert.Equal(Start.Y, First.StoredPosition.Y)
            AssertUndoRedo(Fixture, Start, Function() First.StoredPosition)

            ' A rubber band over both selects both.
            Drag(Display, New Point(60, 60), New Point(400, 300))
            ' Both lists are sorted by ID, so the comparison does not depend on the order of
            ' selection.
            Assert.Equal(Rectangles.Cast(Of VeltaNoObject).OrderBy(Function(R) R.ID), Selected(Fixture).OrderBy(Function(R) R.ID))
        End Using
    End Sub

    ''' <summary>
    ''' Runs rotate, flip, delete, copy and paste, cut and paste, format painter and align on the
    ''' drawn rectangles, and checks each against undo and redo.
    ''' </summary>
    <Fact>
    Public Sub EditionCommandsAreUndoneAndRedone()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Display = Fixture.Display()
            Dim Rectangles = TwoRectangles(Fixture, Sheet)
            Dim First = Rectangles(0), Second = Rectangles(1)
            ' Each command runs with the second rectangle as the only selection, picked by a click
            ' on its left edge at (250,130).
            Dim Run = Sub(FunctionCall As String)
                          SelectAt(Fixture, New Point(250, 130))
                          VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, FunctionCall)
                      End Sub

            Run("Rotate90Left")
            ' Angle(Nothing) reads 0 before the command and something else after it.
            AssertUndoRedo(Fixture, 0, Function() Second.Angle(Nothing))
            Dim Corners = Points(Second)
            Run("FlipHorizontally")
            ' Points after the first are relative, so a horizontal flip negates the second
            ' corner's X; for example, 50 becomes -50.
            Assert.Equal(-Corners(1).X, Points(Second)(1).X)
            AssertUndoRedo(Fixture, String.Join(";", Corners), Function() String.Join(";", Points(Second)))
            Run("Delete")
            ' A deleted object reads IsValid False, and Undo must make it valid again.
            AssertUndoRedo(Fixture, True, Function() Second.IsValid)

            ' Copy, then paste where the next click lands: a new rectangle of the same size.
            Dim Count = Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Count
            Run("Copy")
            ' The sheet's root item is reselected so that Paste targets the sheet.
            Display.RootGraphicalEditorItem.Selected = True
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Paste")
            VeltaNoTestSession.Click(Display, New Point(420, 320))
            Dim Pasted = Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Except(Rectangles).Single
            ' An equal relative second corner means the pasted rectangle has the same size as the
            ' second rectangle.
            Assert.Equal(Points(Second)(1), Points(Pasted)(1))
            ' The paste click at x = 420 lies right of the second rectangle, so the copy must sit
            ' further right.
            Assert.True(Pasted.StoredPosition.X > Second.StoredPosition.X)
            ' Only valid rectangles are counted. Count plus one after the paste must drop back to
            ' Count on Undo.
            AssertUndoRedo(Fixture, Count, Function() Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Count(Function(R) R.IsValid))

            ' Cut and paste moves it.
            Run("Cut")
            Display.RootGraphicalEditorItem.Selected = True
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Paste")
            VeltaNoTestSession.Click(Display, New Point(420, 320))
            ' After cut and paste, the original object is invalid but the number of valid
            ' rectangles is unchanged, since a new one replaces it. One Undo must make the
            ' original valid again.
            Assert.False(Second.IsValid)
            Assert.Equal(Count, Sheet.Children.List.OfType(Of VeltaNoRectangleObject).Count(Function(R) R.IsValid))
            AssertUndoRedo(Fixture, True, Function() Second.IsValid)

            ' The format painter takes the line width of the selection to the clicked object.
            Second.LineWidth = 5
            Dim Width = First.LineWidth
            Run("FormatPainter")
            ' The painter is applied by clicking the first rectangle's left edge.
            VeltaNoTestSession.Click(Display, New Point(100, 120))
            Assert.Equal(5, First.LineWidth)
            AssertUndoRedo(Fixture, Width, Function() First.LineWidth)

            ' Align: both selected, two clicks on one vertical axis.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
            ' The same band as in the selection test selects both rectangles again.
            Drag(Display, New Point(60, 60), New Point(400, 300))
            ' Both X values are joined into a string so that undo and redo can compare them as one
            ' value.
            Dim Lefts = {First.StoredPosition.X, Second.StoredPosition.X}
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "AlignObjects")
            ' Both clicks are at x = 200, which defines the vertical axis the rectangles are
            ' aligned on.
            VeltaNoTestSession.Click(Display, New Point(200, 100))
            VeltaNoTestSession.Click(Display, New Point(200, 200))
            Assert.Equal(First.StoredPosition.X, Second.StoredPosition.X)
            AssertUndoRedo(Fixture, String.Join(";", Lefts), Function() First.StoredPosition.X & ";" & Second.StoredPosition.X)
        End Using
    End Sub

    ''' <summary>
    ''' Creates a text, selects it with a rubber band, scales it through a typed factor with undo
    ''' and redo, then scales it with the wheel in the Scale tool.
    ''' </summary>
    <Fact>
    Public Sub TextIsScaledByFactorAndWheel()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Fixture.DialogHandler = TypeTextValue("Pump 1")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateText")
            VeltaNoTestSession.Click(Fixture.Display(), New Point(120, 120))
            Dim Text = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoTextObject))
            Dim Area = Text.DisplayedArea
            ' A drag of (30,40) filtered along the unturned text is its length, 50, along the text.
            Assert.Equal(New Point(50, 0), Text.FilterDeltaAcordingToOrientation(New Point(30, 40), New VeltaNoDictionary(New List(Of VeltaNoObject) From {Text})))
            ' Selected by a rubber band around it.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SelectionMode")
            ' The band from (100,100) to (200,140) surrounds the text clicked at (120,120).
            Drag(Fixture.Display(), New Point(100, 100), New Point(200, 140))
            Assert.Same(Text, Assert.Single(Selected(Fixture)))
            ' "2" is queued for the prompt that ScaleFactor opens.
            Fixture.Answers.Enqueue("2")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ScaleFactor")
            ' The factor must move Scale(1) away from 1.0, and the helper ends with it undone, so
            ' the wheel step below starts again from 1.0.
            AssertUndoRedo(Fixture, 1.0F, Function() Text.Scale(1))
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Scale")
            Move(Fixture.Display(), New Point(150, 120))
            ' The wheel is raised on the editor form with the pointer over the text, and the
            ' expected result is 1.1 to three decimal places.
            VeltaNoTestSession.Raise(Fixture.Editor, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 150, 120, 1200))
            Assert.Equal(1.1F, Text.Scale(1), 3)
        End Using
    End Sub

    ''' <summary>The context menu on screen (Mono's ToolStripManager lists every tool strip).</summary>
    Private Shared Function ShownContextMenu() As ContextMenuStrip
        ' Reads ToolStripManager's private static "toolstrips" field by reflection and treats its
        ' entries as weak references.
        Dim Strips = CType(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), IEnumerable)
        ' Takes the last live ContextMenuStrip that is visible; Last throws when there is none,
        ' which fails the test.
        Return Strips.Cast(Of WeakReference).Select(Function(Reference) TryCast(Reference.Target, ContextMenuStrip)).Last(Function(Menu) Menu IsNot Nothing AndAlso Menu.Visible)
    End Function

    ''' <summary>
    ''' Right-clicking the second rectangle must select it, show a context menu and run Rotate90Left
    ''' from the menu's Drawing entry. A double-click on the first rectangle must then open an
    ''' explorer on that rectangle.
    ''' </summary>
    <Fact>
    Public Sub ContextMenuAndDoubleClickActOnTheObjectUnderTheMouse()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Display = Fixture.Display()
            Dim Second = TwoRectangles(Fixture, Sheet)(1)
            ' Right click on the second rectangle: it is selected and the menu of its commands shows.
            Move(Display, New Point(2, 2))
            Move(Display, New Point(250, 130))
            ' The hover from (2,2) and then onto the edge comes before a right press and release
            ' at the same point.
            VeltaNoTestSession.Raise(Display, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 250, 130, 0))
            VeltaNoTestSession.Raise(Display, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 250, 130, 0))
            Application.DoEvents()
            Assert.Same(Second, Assert.Single(Selected(Fixture)))
            Dim Menu = ShownContextMenu()
            VeltaNoTestSession.Screenshot(Path.Combine(Path.GetTempPath(), "DrawingJobs-contextmenu.png"))
            Dim DrawingMenu = Menu.Items.OfType(Of ToolStripMenuItem).Single(Function(Item) Item.Text = "Drawing")
            ' Menu items are found by the FunctionCall of the VeltaNoRibbonItem in their Tag, not
            ' by their text.
            Dim Rotate = DrawingMenu.DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(Item) CType(Item.Tag, VeltaNoRibbonItem).FunctionCall = "Rotate90Left")
            Rotate.PerformClick()
            Application.DoEvents()
            ' The menu command must have turned the second rectangle by 90.
            Assert.Equal(90, Second.Angle(Nothing))

            ' A double-click explores the object under the mouse.
            Dim Explored As VeltaNoObject = Nothing
            ' The handler only records which object the explorer opened on and returns False.
            Fixture.DialogHandler = Function(Dialog As Form)
                                        Dim Explorer = TryCast(Dialog, VeltaNoExplorerForm)
                                        If Explorer IsNot Nothing Then Explored = Explorer.MainView.TreeView.RootRow.SourceVeltaNoObject
                                        Return False
                                    End Function
            SelectAt(Fixture, New Point(100, 120))
            VeltaNoTestSession.Raise(Display, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 100, 120, 0))
            Application.DoEvents()
            Assert.IsType(Of VeltaNoRectangleObject)(Explored)
            ' The explored object is a rectangle but not the second one, so the double-click acted
            ' on the first rectangle, which is under the mouse.
            Assert.NotSame(Second, Explored)
        End Using
    End Sub

    ''' <summary>
    ''' Opens two sheets in tabs and switches between them, then checks wheel zoom, ZoomAll and a
    ''' zoom window. It also checks grid snap on drawn lines and turns on the large cursor cross.
    ''' </summary>
    <Fact>
    Public Sub SheetsOpenInTabsWithZoomGridSnapAndLargeCursor()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim A3 = OpenSheet(Fixture)
            ' Both sheets go into the same project, and the tab opened last becomes active.
            Dim A4 = OpenSheet(Fixture, "A4")
            Dim Tray = Fixture.Editor.MainEditorContainer.ViewTray
            Assert.Equal(2, Tray.ViewTabTray.Tabs.Count)
            Assert.Same(A4, Tray.ActiveView.RootObject)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "DisplayPreviousTab")
            Assert.Same(A3, Tray.ActiveView.RootObject)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "DisplayNextTab")
            Assert.Same(A4, Tray.ActiveView.RootObject)

            ' The wheel over the sheet zooms in; zoom all shows the whole sheet again; a zoom
            ' window fills the view with the dragged area.
            Dim Display = Fixture.Display()
            ' The zoom ratio with the whole sheet shown is saved so that ZoomAll can be checked
            ' against it.
            Dim Whole = Display.ZoomRatio
            Move(Display, New Point(200, 200))
            ' A positive delta of 120 over the sheet must raise the ratio.
            VeltaNoTestSession.Raise(Fixture.Editor, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 200, 200, 120))
            Assert.True(Display.ZoomRatio > Whole)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ZoomAll")
            Assert.Equal(Whole, Display.ZoomRatio)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ZoomWindow")
            ' The sheet position of (150,140), the centre of the window dragged below from
            ' (100,100) to (200,180), is taken before the zoom changes.
            Dim Window = Display.RootGraphicalEditorItem.GetScaledMousePosition(New Point(150, 140), False)
            Drag(Display, New Point(100, 100), New Point(200, 180))
            ' A window of 100 by 80 pixels filling the display must raise the ratio more than
            ' threefold.
            Assert.True(Display.ZoomRatio > 3 * Whole)
            ' The dragged window's centre is at the display's centre (within two pixels).
            Dim Centre = Display.RootGraphicalEditorItem.GetScaledMousePosition(New Point(Display.Width \ 2, Display.Height \ 2), False)
            ' Two display pixels are converted to sheet units by dividing by the zoom ratio.
            Assert.InRange(Centre.X, Window.X - 2 / Display.ZoomRatio, Window.X + 2 / Display.ZoomRatio)
            Assert.InRange(Centre.Y, Window.Y - 2 / Display.ZoomRatio, Window.Y + 2 / Display.ZoomRatio)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ZoomAll")

            ' Grid shown, axis snap off, then grid snap on: clicked points land on the grid.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "EnableExtensionAxisSnap")
            ' After this call, the session's extension axis snap reads False, so only the grid can
            ' move the points clicked below.
            Assert.False(Fixture.Session.ExtensionAxisSnap)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ShowOrHideGrid")
            Assert.True(Fixture.Editor.ShowGrid)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateLineSegment")
            VeltaNoTestSession.Click(Display, New Point(103, 101))
            VeltaNoTestSession.Click(Display, New Point(187, 163))
            ' The segment drawn before grid snap is the last one on the sheet; its points keep the
            ' raw, unsnapped clicks.
            Dim Free = Points(A4.Children.List.OfType(Of VeltaNoLineSegmentObject).Last)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SnapOrUnsnapToGrid")
            ' After the toggle, SnapToGrid(False) on the view reports the Standard status.
            Assert.Equal(VeltaNoGraphicalElement.GridSnapStatuses.Standard, Display.GetView.SnapToGrid(False))
            ' The line tool is still on: two more clicks draw the next segment.
            VeltaNoTestSession.Click(Display, New Point(103, 101))
            VeltaNoTestSession.Click(Display, New Point(187, 163))
            Dim Snapped = Points(A4.Children.List.OfType(Of VeltaNoLineSegmentObject).Last)
            Dim Grid = A4.Environment(True).GridStep
            ' The unsnapped segment must have some coordinate off the grid step; otherwise the
            ' snapped check below would prove nothing.
            Assert.True(Free.Any(Function(P) P.X Mod Grid <> 0 OrElse P.Y Mod Grid <> 0))
            ' Each point of the snapped segment, the absolute first and the relative second, is
            ' expected on the grid step.
            Assert.All(Snapped, Sub(P) Assert.Equal(0, P.X Mod Grid + P.Y Mod Grid))

            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "DisplayLargeCursorCross")
            ' The editor's flag must read True, and the move afterwards draws the cross into the
            ' saved screenshot.
            Assert.True(Fixture.Editor.DisplayLargeCursorCross)
            Move(Display, New Point(250, 150))
            VeltaNoTestSession.Screenshot(Path.Combine(Path.GetTempPath(), "DrawingJobs-views.png"))
        End Using
    End Sub

    ''' <summary>Answers the shortcut dialog by holding a key and clicking OK.</summary>
    Private Shared Function PressShortcut(ShortcutKey As Keys) As Func(Of Form, Boolean)
        Return Function(Dialog As Form)
                   ' Only a VeltaNoMessageBox is handled; any other dialog returns False.
                   If TypeOf Dialog IsNot VeltaNoMessageBox Then Return False
                   ' The key down is raised on the box so it records the shortcut key before OK is
                   ' pressed.
                   VeltaNoTestSession.Raise(Dialog, "OnKeyDown", New KeyEventArgs(ShortcutKey))
                   ' The button tray is read from the private "_ButtonsTray" field by reflection,
                   ' and the OK button is found by its PromptID.
                   Dim Tray = Dialog.GetType.GetField("_ButtonsTray", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dialog)
                   Dim OK = CType(Tray, VeltaNoButtonsTray).Buttons.Single(Function(Button) Button.PromptID = "OK").DisplayedArea
                   ' The centre of OK's area uses integer halves, and the click is preceded by a
                   ' hover at the same point.
                   Dim Centre As New Point(OK.X + OK.Width \ 2, OK.Y + OK.Height \ 2)
                   VeltaNoTestSession.Raise(Dialog, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, Centre.X, Centre.Y, 0))
                   VeltaNoTestSession.Raise(Dialog, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, Centre.X, Centre.Y, 0))
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Defines F12 as a shortcut for CreateRectangle through the ribbon and a message box, then
    ''' checks that F13 does nothing and that F12 starts the rectangle tool.
    ''' </summary>
    <Fact>
    Public Sub ShortcutDefinedByTheUserRunsItsFunction()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            ' Define: the shortcut item, then the command's button, then the key.
            Fixture.DialogHandler = PressShortcut(Keys.F12)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "DefineKeyBoardShortCut")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateRectangle")
            ' The empty idle function shows that the CreateRectangle call during the definition
            ' did not also start the tool.
            Assert.Equal("", Fixture.Editor.FormRibbon.GetCurrentIdleFunction)
            Fixture.DialogHandler = Nothing

            Key(Fixture.Editor, Keys.F13) ' a key no command has
            Assert.Equal("", Fixture.Editor.FormRibbon.GetCurrentIdleFunction)
            Key(Fixture.Editor, Keys.F12)
            Assert.Equal("CreateRectangle", Fixture.Editor.FormRibbon.GetCurrentIdleFunction)
            ' Two clicks with the tool started by F12 must leave one rectangle on the sheet.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(100, 100))
            VeltaNoTestSession.Click(Fixture.Display(), New Point(160, 140))
            Assert.Single(Sheet.Children.List.OfType(Of VeltaNoRectangleObject))
        End Using
    End Sub

    ''' <summary>Holds Shift on the X display (xdotool) while an action runs.</summary>
    Private Shared Sub WithShift(Action As Action)
        ' xdotool presses a real Shift on the X display, and WaitForExit makes sure the press is
        ' done before going on.
        Process.Start("xdotool", "keydown shift").WaitForExit()
        ' Messages are pumped before and after a short sleep so the application sees the new key
        ' state before the action runs.
        Application.DoEvents() : Threading.Thread.Sleep(300) : Application.DoEvents()
        Try
            Action()
        Finally
            ' The release sits in Finally, so Shift is let go even when the action throws.
            Process.Start("xdotool", "keyup shift").WaitForExit()
            Application.DoEvents() : Threading.Thread.Sleep(300) : Application.DoEvents()
        End Try
    End Sub

    ''' <summary>The display's pixels around a display position, as its paint draws them.</summary>
    Private Shared Function PixelsAround(Display As VeltaNoGraphicalDisplay, P As Point) As List(Of Integer)
        Using Picture As New Bitmap(Display.Width, Display.Height)
            ' DrawToBitmap runs the control's own paint into a bitmap the size of the display.
            Display.DrawToBitmap(Picture, New Rectangle(0, 0, Display.Width, Display.Height))
            ' Returns 81 ARGB values from the 9 by 9 square centred on P, with X in the outer
            ' loop. GetPixel throws if P is within 4 px of the display's edge.
            Return (From X In Enumerable.Range(P.X - 4, 9) From Y In Enumerable.Range(P.Y - 4, 9) Select Picture.GetPixel(X, Y).ToArgb).ToList
        End Using
    End Function

    ''' <summary>
    ''' Places a library symbol, which gets a new component, then places it again with Shift held,
    ''' which links it to the existing component. It then checks that connection points get drawn
    ''' and that a connector pin symbol under the view state set here is not placed.
    ''' </summary>
    <Fact>
    Public Sub SymbolPlacedFromTheLibraryCreatesOrLinksItsComponent()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Project = CType(Sheet.Parent, VeltaNoWorkObject)
            ' The first library symbol is picked as a thumbnail, and the next click on the display
            ' places it.
            Dim Symbol = Fixture.LibrarySymbols()(0)
            Fixture.PickThumbnail(Symbol)
            VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 150))
            Dim First = Assert.Single(Sheet.Children.List.OfType(Of VeltaNoWorkBlock))
            ' The block's StoredPosition must equal the sheet position of the click.
            Assert.Equal(Model(Fixture.Display(), New Point(150, 150)), First.StoredPosition)
            Dim Component = First.RepresentedWorkObject
            Assert.Equal("Component", Component.Class.Name)
            ' The block's represented work object must be a "Component" whose parent is the
            ' sheet's project.
            Assert.Same(Project, Component.Parent)

            ' With Shift held, the placed symbol is linked with a component the user picks.
            Fixture.DialogHandler = Function(Dialog As Form)
                                        Dim Explorer = TryCast(Dialog, VeltaNoExplorerForm)
                                        If Explorer Is Nothing Then Return False
                                        Dim Root = Explorer.MainView.TreeView.RootRow
                                        Root.Selected = True
                                        VeltaNoTestSession.RunRibbonFunction(Explorer, "ExecuteQuery|Components")
                                        Root.ExecutedQueries.SelectMany(Function(Query) Query.Rows).Single(Function(Row) Row.SourceVeltaNoObject Is Component).Selected = True
                                        VeltaNoTestSession.RunRibbonFunction(Explorer, "ValidateSelection")
                                        Return True
                                    End Function
            Fixture.PickThumbnail(Symbol)
            ' The placing click is made while a real Shift is held.
            WithShift(Sub() VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 300)))
            Dim Second = Sheet.Children.List.OfType(Of VeltaNoWorkBlock).Single(Function(Block) Block IsNot First)
            Assert.Same(Component, Second.RepresentedWorkObject)
            ' The component made for the second symbol before the link is gone again.
            Assert.Single(Project.ChildrenWorkObjects.List.OfType(Of VeltaNoWorkObject).Where(Function(Child) Child.Class.Name = "Component"))

            ' Zoomed in, "Show/Hide connection points" draws the symbol's points where they lie.
            Dim Display = Fixture.Display()
            Move(Display, New Point(150, 150))
            ' A wheel delta of 360 over the first symbol zooms in before the pixels are compared.
            VeltaNoTestSession.Raise(Fixture.Editor, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 150, 150, 360))
            ' The first connection point's displayed position on the sheet is converted back to
            ' display pixels.
            Dim Pin = Display.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(CType(First.ConnectionPoints.List(0), VeltaNoConstructionPoint).DisplayedPosition(Sheet), True)
            Dim Hidden = PixelsAround(Display, Pin)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "ShowOrHideConnectionPoints")
            Assert.True(Fixture.Session.ConnectionPointsDisplay)
            ' The pixels around that point must change once the session's ConnectionPointsDisplay
            ' reads True.
            Assert.NotEqual(Hidden, PixelsAround(Display, Pin))

            ' A connector pin symbol refused at a level-1 licence is not placed, and the display repaints again.
            Dim PinSymbol As New VeltaNoGraphicalConnectorPin(Symbol.Parent, Nothing, Nothing)
            Fixture.Editor.MainEditorContainer.LibraryEditor.SetThumbnailViewer(Nothing)
            ' The view state is replaced with one built here before the pick, which is the case
            ' the comment above calls a level-1 licence.
            Fixture.Session.CurrentView.LatestViewState = New RalraRia.VeltaNoViewState("", 1, True, "Test user", "", "", "", "", "")
            Fixture.PickThumbnail(PinSymbol)
            VeltaNoTestSession.Click(Display, New Point(300, 300))
            Assert.Empty(Sheet.Children.List.OfType(Of VeltaNoGraphicalConnectorPin))
            ' InsertingThumbnail False shows the display left insertion mode after the refused
            ' placement.
            Assert.False(Display.InsertingThumbnail)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a wire between two placed symbols and a separate named wire pasted from its own tab,
    ''' renumbers the project, and checks that the joined wire shares one net number that differs
    ''' from the separate one and shows in its text.
    ''' </summary>
    <Fact>
    Public Sub WiresJoinConnectionPointsAndShareTheirEquipotential()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Display = Fixture.Display()
            Dim Thumbnails = Fixture.LibrarySymbols()
            ' Points on the grid so that wire ends meet connection points exactly.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "EnableExtensionAxisSnap")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SnapOrUnsnapToGrid")
            For Each Place In {New Point(150, 150), New Point(150, 300)}
                Fixture.PickThumbnail(Thumbnails(0))
                VeltaNoTestSession.Click(Display, Place)
            Next
            ' Takes the display pixel of each block's second connection point, in the sheet's
            ' child order.
            Dim Ends = Sheet.Children.List.OfType(Of VeltaNoWorkBlock).Select(Function(Block) Display.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(CType(Block.ConnectionPoints.List(1), VeltaNoConstructionPoint).DisplayedPosition(Sheet), True)).ToList

            ' One phase: from the first symbol's right point to a corner, then on to the other
            ' symbol.
            Fixture.PickThumbnail(Thumbnails(1))
            ' The corner is 60 px right of the first end, at the same height.
            Dim Corner As New Point(Ends(0).X + 60, Ends(0).Y)
            ' The pointer is moved away first, so the first click arrives onto the connection
            ' point from elsewhere.
            Move(Display, New Point(2, 2))
            VeltaNoTestSession.Click(Display, Ends(0))
            VeltaNoTestSession.Click(Display, Corner)
            ' The wire ended on a free point: the next click continues it from there.
            VeltaNoTestSession.Click(Display, Ends(1))
            Dim Joined = Sheet.Children.List.OfType(Of VeltaNoConnection).ToList
            ' The two clicked legs must give exactly two connection objects. The first starts at
            ' the first end's sheet position and has its point 1 connected.
            Assert.Equal(2, Joined.Count)
            Assert.Equal(Model(Display, Ends(0)), Joined(0).StoredPosition)
            Assert.True(Joined(0).IsPoint1Connected)
            ' A wire of its own elsewhere: a named connection (its net's number as its text),
            ' copied from its tab and pasted on the sheet.
            Fixture.PickThumbnail(Thumbnails(1))
            ' "Mains" answers the name prompt, and CreateNewConnection opens the new connection as
            ' the active tab's root object.
            Fixture.Answers.Enqueue("Mains")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateNewConnection")
            ' Selects that connection's row so that Copy takes it.
            Fixture.SelectRows(Nothing, Fixture.Editor.MainEditorContainer.ViewTray.ActiveView.RootObject)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Copy")
            ' Switches back to the sheet's tab and selects its root item so that the paste lands
            ' on the sheet.
            Fixture.Editor.MainEditorContainer.ViewTray.ViewTabTray.Tabs.Cast(Of GalveLix.VeltaNoViewTab).Single(Function(Tab) Tab.View.RootObject Is Sheet).Activate()
            Fixture.Display().RootGraphicalEditorItem.Selected = True
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Paste")
            VeltaNoTestSession.Click(Fixture.Display(), New Point(150, 420))
            ' The pasted connection is the only one not in Joined.
            Dim Alone = Sheet.Children.List.OfType(Of VeltaNoConnection).Except(Joined).Single

            ' The nets are built when the project is renumbered.
            Fixture.SelectInTree(Sheet.Parent)
            ' Renumber runs with the project selected in the tree.
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "Renumber")
            Assert.NotNull(Joined(0).AssociatedEquipotential)
            Assert.Same(Joined(0).AssociatedEquipotential, Joined(1).AssociatedEquipotential)
            Assert.NotSame(Joined(0).AssociatedEquipotential, Alone.AssociatedEquipotential)
            ' Each wire's net number; none may be empty, the two legs must share one number, and
            ' the pasted wire must have another.
            Dim Numbers = {Joined(0), Joined(1), Alone}.Select(Function(Wire) Wire.AssociatedEquipotential.GetWorkIDValue).ToList
            Assert.DoesNotContain("", Numbers)
            Assert.Equal(Numbers(0), Numbers(1))
            Assert.NotEqual(Numbers(0), Numbers(2))
            Assert.Equal(Numbers(2), Alone.ConnectionText.Value(True))
            ' The default wire shows its net's number too.
            Assert.Equal(Numbers(0), Joined(0).ConnectionText.Value(True))
        End Using
    End Sub

    ''' <summary>
    ''' Draws a two-phase wire twice, the second time after one Shift-held wheel notch, and checks
    ''' that the horizontal extent of its phases is positive and grows in the second run.
    ''' </summary>
    <Fact>
    Public Sub TwoPhaseWiresTakeTheSpacingSetWithTheWheel()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            Dim Display = Fixture.Display()
            Dim Wire = Fixture.LibrarySymbols()(1)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "EnableExtensionAxisSnap")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "SnapOrUnsnapToGrid")
            Dim Widths As New List(Of Integer)
            ' A Notch of 0 is the baseline run; -120 is one notch applied with Shift held.
            For Each Notch In {0, -120}
                Dim Before = Sheet.Children.List.OfType(Of VeltaNoConnection).ToList
                Fixture.PickThumbnail(Wire)
                VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "TwoPhaseConnection")
                ' The second run starts at x = 300 so its wires stay clear of the first run's.
                Dim Left = If(Notch = 0, 100, 300)
                ' Start, direction of the phases, end.
                For Each Click In {New Point(Left, 100), New Point(Left, 110), New Point(Left + 60, 200)}
                    VeltaNoTestSession.Click(Display, Click)
                Next
                ' A right click takes back the last point; it is clicked again.
                VeltaNoTestSession.Click(Display, New Point(Left + 60, 200), MouseButtons.Right)
                ' After the right click, the display holds two insertion points: the start and the
                ' direction point.
                Assert.Equal(2, Display.ConnectionInsertionPoints.Count)
                VeltaNoTestSession.Click(Display, New Point(Left + 60, 200))
                ' Shift and the wheel widen the spacing between the phases.
                If Notch <> 0 Then WithShift(Sub() VeltaNoTestSession.Raise(Fixture.Editor, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, Left + 60, 250, Notch)))
                VeltaNoTestSession.Click(Display, New Point(Left + 60, 300))
                Dim Phases = Sheet.Children.List.OfType(Of VeltaNoConnection).Except(Before).ToList
                Assert.True(Phases.Count >= 2)
                ' Each phase contributes its start X and its end X, which is the start plus
                ' Point1's relative X. The width is the largest of these minus the smallest.
                Dim Xs = Phases.SelectMany(Function(Phase) {Phase.StoredPosition.X, Phase.StoredPosition.X + Phase.Point1.StoredPosition.X}).ToList
                Widths.Add(Xs.Max - Xs.Min)
                ' The tool returns to one phase before the next run and after the last one.
                VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "OnePhaseConnection")
            Next
            Assert.True(Widths(0) > 0)
            Assert.True(Widths(1) > Widths(0))
        End Using
    End Sub

    ''' <summary>
    ''' Creating a connection named "Mains" adds a "Mains" class under "Net" and opens the
    ''' connection. Asking again with the same name brings a message box, and a blank answer then
    ''' ends the request without a second class.
    ''' </summary>
    <Fact>
    Public Sub NamedConnectionIsCreatedOnceByItsName()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            OpenSheet(Fixture)
            Dim Environment = Fixture.Session.Environment(True)
            ' The wire picked in the library brings the connection tools. The name asked first,
            ' then the same name again: refused with a message, then a blank answer cancels.
            Dim Wire = Fixture.LibrarySymbols()(1)
            Fixture.PickThumbnail(Wire)
            Fixture.Answers.Enqueue("Mains")
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateNewConnection")
            ' The answered name becomes a class that must derive from "Net", and the new
            ' connection is named after it and uses it as its EquipotentialClass.
            Dim Mains = Environment.GetClassByName("Mains")
            Assert.True(Mains.IsSubClassOf("Net"))
            Dim Connection = CType(Fixture.Editor.MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoConnection)
            Assert.Equal("Mains", Connection.Name)
            Assert.Same(Mains, Connection.EquipotentialClass)

            ' Both answers are queued before the call: "Mains" is refused with a message box, and
            ' " " follows as the blank answer.
            Fixture.Answers.Enqueue("Mains")
            Fixture.Answers.Enqueue(" ")
            Fixture.PickThumbnail(Wire)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateNewConnection")
            Assert.Contains(Fixture.ClosedWindows, Function(Closed) Closed.StartsWith("VeltaNoMessageBox"))
            ' Exactly one "Mains" class may remain under "Net".
            Assert.Single(Environment.GetClassByName("Net").Children.List.OfType(Of VeltaNoClass).Where(Function(NetClass) NetClass.Name = "Mains"))
        End Using
    End Sub

    ''' <summary>
    ''' Builds three line segments directly through the constructor, with no clicks or repaint in
    ''' between, and checks that each stays valid and on the sheet.
    ''' </summary>
    <Fact>
    Public Sub ObjectsMadeOneAfterAnotherWithoutRepaintAllStay()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            ' As an import makes them: a sheet without title block once kept only the first.
            Dim Lines = {0, 1000, 2000}.Select(Function(Y) New VeltaNoLineSegmentObject(Sheet, New Point(0, Y), New Point(3000, Y))).ToList
            Assert.All(Lines, Sub(Line) Assert.True(Line.IsValid))
            Assert.Equal(3, Sheet.Children.List.OfType(Of VeltaNoLineSegmentObject).Count)
        End Using
    End Sub

    ''' <summary>
    ''' With no dialog handler set, clicking with the text tool lets the fixture close the explorer
    ''' unanswered. The test checks that no text remains and the display holds no object in
    ''' creation.
    ''' </summary>
    <Fact>
    Public Sub TextWhoseDialogIsCancelledIsRemoved()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim Sheet = OpenSheet(Fixture)
            VeltaNoTestSession.RunRibbonFunction(Fixture.Editor, "CreateText")
            ' The fixture closes the text dialog without an answer.
            VeltaNoTestSession.Click(Fixture.Display(), New Point(120, 120))
            Assert.Contains(Fixture.ClosedWindows, Function(Closed) Closed.StartsWith("VeltaNoExplorerForm"))
            Assert.Empty(Sheet.Children.List.OfType(Of VeltaNoTextObject))
            ' ObjectInCreation must be cleared, so the display is not left with the removed text
            ' half drawn.
            Assert.Null(Fixture.Display().ObjectInCreation)
        End Using
    End Sub

End Class
