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

End Class
