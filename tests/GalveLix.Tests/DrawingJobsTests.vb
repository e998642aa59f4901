Imports ElviNo
Imports GalveLix

Public Class DrawingJobsTests

    <Fact>
    Public Sub Explore()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Editor = Fixture.OpenEditor()
            VeltaNoTestSession.RunRibbonFunction(Editor, "CreateSubItem|Project")
            Dim Project As VeltaNoWorkObject = Session.GetProjects().Cast(Of VeltaNoWorkObject).First
            Dim Sheet As New VeltaNoSheet(Project, "A3")
            Dim View = Editor.MainEditorContainer.ViewTray.AddView(Sheet, False)
            Application.DoEvents()
            Dim D = Fixture.Display()
            D.RootGraphicalEditorItem.Selected = True
            Application.DoEvents()
            For Each Test In {New Object() {"CreateLineSegment", 2}, New Object() {"CreateRectangle", 2}, New Object() {"CreateCircleDiameter", 2}, New Object() {"CreateCircleRadius", 2}, New Object() {"CreatePolyline", -3}, New Object() {"CreateSpline", -3}, New Object() {"CreateArc", 3}, New Object() {"CreateEllipse", 2}, New Object() {"CreateText", 1}, New Object() {"CreateDimension", 3}, New Object() {"CreateRevisionCloud", -3}}
                Dim Before = Sheet.Children.List.Cast(Of VeltaNoObject).ToList
                Try
                    VeltaNoTestSession.RunRibbonFunction(Editor, CStr(Test(0)))
                    Dim N As Integer = Math.Abs(CInt(Test(1)))
                    For i = 0 To N - 1
                        VeltaNoTestSession.Click(D, New Point(100 + 60 * i, 100 + 25 * i * i))
                    Next
                    If CInt(Test(1)) < 0 Then
                        VeltaNoTestSession.Raise(D, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 400, 300, 0))
                        VeltaNoTestSession.Raise(D, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 400, 300, 0))
                    End If
                Catch ex As Exception
                    Console.Error.WriteLine(ex.ToString)
                End Try
                Console.Error.WriteLine("== " & CStr(Test(0)) & " idle=" & Editor.FormRibbon.GetCurrentIdleFunction & " increation=" & (D.ObjectInCreation IsNot Nothing))
                For Each C In Sheet.Children.List.Cast(Of VeltaNoObject).Except(Before)
                    Describe(C, "  ")
                Next
            Next
            Console.Error.WriteLine("expected " & D.RootGraphicalEditorItem.GetScaledMousePosition(New Point(100, 100), True).ToString & D.RootGraphicalEditorItem.GetScaledMousePosition(New Point(160, 125), True).ToString)
            VeltaNoTestSession.Screenshot("/tmp/j10/a.png")
            Console.Error.WriteLine("closed: " & String.Join(" | ", Fixture.ClosedWindows))
        End Using
    End Sub

    Sub Describe(O As VeltaNoObject, Indent As String)
        Dim Txt = Indent & O.GetType.Name & " class=" & If(TryCast(O, VeltaNoWorkObject)?.Class Is Nothing, "-", CType(O, VeltaNoWorkObject).Class.Name)
        Dim CP = TryCast(O, VeltaNoConstructionPoint)
        If CP IsNot Nothing Then Txt &= " stored=" & CP.StoredPosition.ToString
        Dim GE = TryCast(O, VeltaNoGraphicalElement)
        If GE IsNot Nothing AndAlso CP Is Nothing Then Txt &= " increation=" & GE.InCreation
        Console.Error.WriteLine(Txt)
        For Each C As VeltaNoObject In O.Children.List
            If TypeOf C Is VeltaNoGraphicalElement Then Describe(C, Indent & "  ")
        Next
    End Sub
End Class
