Imports GalveLix

''' <summary>
''' The graphical display's scroll and zoom transform: every drawing, click and paste on a sheet
''' goes through it between model positions and display pixels.
''' </summary>
Public Class GraphicalDisplayTransformTests

    <Fact>
    Public Sub ScrollOffSetMovesModelPositionsLeftAndUp()
        Using Display As New VeltaNoGraphicalDisplay()
            Display.OffSet = New Point(30, 20)
            ' Model Y grows upward while screen Y grows downward, so the two axes take the offset
            ' with opposite signs.
            Assert.Equal(New Point(70, 70), Display.GetOffSetPosition(New Point(100, 50)))
        End Using
    End Sub

    <Fact>
    Public Sub ScaledOffSetFollowsTheZoomRatio()
        Using Display As New VeltaNoGraphicalDisplay()
            Display.OffSet = New Point(100, 50)
            Display.ZoomRatio = 1.5
            Assert.Equal(New Point(150, 75), Display.ScaledOffSet)
            Display.ZoomRatio = 0.5
            Assert.Equal(New Point(50, 25), Display.ScaledOffSet)
        End Using
    End Sub

    <Fact>
    Public Sub PasteClickWithNothingToPasteClosesItsUserFunctionCall()
        Using Fixture As New VeltaNoTestSession
            Dim Session As ElviNo.VeltaNoSession = Fixture.Start()
            Fixture.OpenEditor()
            Fixture.CreateSheet(Fixture.CreateProject())
            Dim Indent As Integer = Session.UserFunctionCallIndent
            ' Nothing was copied, so the paste yields no objects.
            Fixture.Display().PasteInitialised = True
            VeltaNoTestSession.Click(Fixture.Display(), New Point(200, 200))
            Assert.Equal(Indent, Session.UserFunctionCallIndent)
        End Using
    End Sub

End Class
