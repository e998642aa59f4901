' Stand-in for DxfUtil of WW.Cad.Base in the commercial DWG/DXF library WW.Cad.dll: the one helper
' the program calls, computing a real transform.

Namespace WW.Cad.Base

    Public NotInheritable Class DxfUtil
        Private Sub New()
        End Sub

        ''' <summary>The transform that fits the box from1-from2 into the box to1-to2 with one scale
        ''' for both axes (the drawing keeps its proportions) and puts fromCenter on toCenter. An axis
        ''' whose direction differs between the boxes is mirrored: to1 = (0, height) and to2 =
        ''' (width, 0) turn Y downwards, as on screen.</summary>
        Public Shared Function GetScaleTransform(from1 As Point3D, from2 As Point3D, fromCenter As Point3D, to1 As Point3D, to2 As Point3D, toCenter As Point3D) As Matrix4D
            Dim FromSize As New Vector3D(from2.X - from1.X, from2.Y - from1.Y, 0)
            Dim ToSize As New Vector3D(to2.X - to1.X, to2.Y - to1.Y, 0)
            Dim Scale As Double = Double.PositiveInfinity
            If FromSize.X <> 0 Then Scale = System.Math.Min(Scale, System.Math.Abs(ToSize.X / FromSize.X))
            If FromSize.Y <> 0 Then Scale = System.Math.Min(Scale, System.Math.Abs(ToSize.Y / FromSize.Y))
            If Double.IsInfinity(Scale) Then Scale = 1
            Dim SignX As Double = If(FromSize.X * ToSize.X < 0, -1, 1)
            Dim SignY As Double = If(FromSize.Y * ToSize.Y < 0, -1, 1)
            Return Transformation4D.Translation(toCenter.X, toCenter.Y, toCenter.Z) *
                   Transformation4D.Scaling(SignX * Scale, SignY * Scale, Scale) *
                   Transformation4D.Translation(-fromCenter.X, -fromCenter.Y, -fromCenter.Z)
        End Function
    End Class

End Namespace
