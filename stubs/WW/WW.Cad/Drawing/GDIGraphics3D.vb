' Stand-in for GDIGraphics3D of WW.Cad.Drawing.GDI in the commercial DWG/DXF library WW.Cad.dll,
' the library's on-screen renderer. A renderer is not rebuilt here: Draw only fills the area with
' the background colour and outlines the box the drawing occupies, so that the program's display
' of an imported drawing runs and shows where the drawing lies. What the program computes from it
' is real: BoundingBox gives the true extents of the entities on enabled layers, and To2DTransform
' places that outline.

Namespace WW.Cad.Drawing.GDI

    Public Class GDIGraphics3D
        Private ReadOnly _Config As GraphicsConfig
        Private ReadOnly _Drawables As New List(Of DxfEntity)

        Public Sub New(config As GraphicsConfig)
            _Config = config
        End Sub

        ''' <summary>Maps model coordinates to the control's pixels.</summary>
        Public Property To2DTransform As Matrix4D = Matrix4D.Identity

        ''' <summary>Takes the entities to draw from the model: those on enabled layers. Called again
        ''' after a layer is switched on or off.</summary>
        Public Sub CreateDrawables(model As DxfModel)
            _Drawables.Clear()
            If model Is Nothing Then Return
            For Each CurrentEntity In model.Entities
                If CurrentEntity.Layer Is Nothing OrElse CurrentEntity.Layer.Enabled Then _Drawables.Add(CurrentEntity)
            Next
        End Sub

        ''' <summary>Grows bounds to hold every drawable, transformed by the matrix.</summary>
        Public Sub BoundingBox(bounds As Bounds3D, transform As Matrix4D)
            Dim Points As New List(Of Point3D)
            For Each CurrentEntity In _Drawables
                CurrentEntity.AddPoints(Points)
            Next
            For Each CurrentPoint In Points
                bounds.Update(transform.Transform(CurrentPoint))
            Next
        End Sub

        ''' <summary>Fills the area with the background colour and outlines the drawing's box.</summary>
        Public Sub Draw(graphics As System.Drawing.Graphics, area As System.Drawing.Rectangle)
            Using Background As New System.Drawing.SolidBrush(_Config.BackColor)
                graphics.FillRectangle(Background, area)
            End Using
            Dim Bounds As New Bounds3D
            BoundingBox(Bounds, Matrix4D.Identity)
            If Not Bounds.Initialized Then Return
            Dim Corner1 As Point3D = To2DTransform.Transform(Bounds.Corner1)
            Dim Corner2 As Point3D = To2DTransform.Transform(Bounds.Corner2)
            Dim Outline As New System.Drawing.RectangleF(CSng(System.Math.Min(Corner1.X, Corner2.X)), CSng(System.Math.Min(Corner1.Y, Corner2.Y)),
                                                         CSng(System.Math.Abs(Corner2.X - Corner1.X)), CSng(System.Math.Abs(Corner2.Y - Corner1.Y)))
            Using Frame As New System.Drawing.Pen(System.Drawing.Color.Gray)
                graphics.DrawRectangle(Frame, Outline.X, Outline.Y, Outline.Width, Outline.Height)
            End Using
        End Sub
    End Class

End Namespace
