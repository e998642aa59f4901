' Stand-in for Matrix4D and Transformation4D of WW.Math in the commercial DWG/DXF library WW.dll:
' a real 4x4 transform (points are column vectors, so A * B applies B first), with only the
' members the program and the other stand-in assemblies use.

Namespace WW.Math

    Public Structure Matrix4D
        ' Row-major elements: M(row, column).
        Private M00, M01, M02, M03, M10, M11, M12, M13, M20, M21, M22, M23, M30, M31, M32, M33 As Double

        Friend Sub New(m00 As Double, m01 As Double, m02 As Double, m03 As Double,
                       m10 As Double, m11 As Double, m12 As Double, m13 As Double,
                       m20 As Double, m21 As Double, m22 As Double, m23 As Double,
                       m30 As Double, m31 As Double, m32 As Double, m33 As Double)
            Me.M00 = m00 : Me.M01 = m01 : Me.M02 = m02 : Me.M03 = m03
            Me.M10 = m10 : Me.M11 = m11 : Me.M12 = m12 : Me.M13 = m13
            Me.M20 = m20 : Me.M21 = m21 : Me.M22 = m22 : Me.M23 = m23
            Me.M30 = m30 : Me.M31 = m31 : Me.M32 = m32 : Me.M33 = m33
        End Sub

        Public Shared ReadOnly Property Identity As Matrix4D
            Get
                Return New Matrix4D(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
            End Get
        End Property

        Friend ReadOnly Property Item(row As Integer, column As Integer) As Double
            Get
                Select Case row * 4 + column
                    Case 0 : Return M00
                    Case 1 : Return M01
                    Case 2 : Return M02
                    Case 3 : Return M03
                    Case 4 : Return M10
                    Case 5 : Return M11
                    Case 6 : Return M12
                    Case 7 : Return M13
                    Case 8 : Return M20
                    Case 9 : Return M21
                    Case 10 : Return M22
                    Case 11 : Return M23
                    Case 12 : Return M30
                    Case 13 : Return M31
                    Case 14 : Return M32
                    Case Else : Return M33
                End Select
            End Get
        End Property

        Public Shared Operator *(a As Matrix4D, b As Matrix4D) As Matrix4D
            Dim Values(15) As Double
            For Row As Integer = 0 To 3
                For Column As Integer = 0 To 3
                    Dim Sum As Double = 0
                    For k As Integer = 0 To 3
                        Sum += a.Item(Row, k) * b.Item(k, Column)
                    Next
                    Values(Row * 4 + Column) = Sum
                Next
            Next
            Return New Matrix4D(Values(0), Values(1), Values(2), Values(3), Values(4), Values(5), Values(6), Values(7),
                                Values(8), Values(9), Values(10), Values(11), Values(12), Values(13), Values(14), Values(15))
        End Operator

        ''' <summary>Transforms a point, translation and perspective division included.</summary>
        Friend Function Transform(p As Point3D) As Point3D
            Dim X As Double = M00 * p.X + M01 * p.Y + M02 * p.Z + M03
            Dim Y As Double = M10 * p.X + M11 * p.Y + M12 * p.Z + M13
            Dim Z As Double = M20 * p.X + M21 * p.Y + M22 * p.Z + M23
            Dim W As Double = M30 * p.X + M31 * p.Y + M32 * p.Z + M33
            If W <> 0 AndAlso W <> 1 Then Return New Point3D(X / W, Y / W, Z / W)
            Return New Point3D(X, Y, Z)
        End Function

        ''' <summary>Transforms a direction: the translation part does not apply.</summary>
        Friend Function Transform(v As Vector3D) As Vector3D
            Return New Vector3D(M00 * v.X + M01 * v.Y + M02 * v.Z,
                                M10 * v.X + M11 * v.Y + M12 * v.Z,
                                M20 * v.X + M21 * v.Y + M22 * v.Z)
        End Function
    End Structure

    ''' <summary>Builds the usual transforms.</summary>
    Public NotInheritable Class Transformation4D
        Private Sub New()
        End Sub

        ''' <summary>Rotation about the Z axis by an angle in radians, counter-clockwise.</summary>
        Public Shared Function RotateZ(angle As Double) As Matrix4D
            Dim Cos As Double = System.Math.Cos(angle)
            Dim Sin As Double = System.Math.Sin(angle)
            Return New Matrix4D(Cos, -Sin, 0, 0, Sin, Cos, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
        End Function

        Public Shared Function Translation(x As Double, y As Double, z As Double) As Matrix4D
            Return New Matrix4D(1, 0, 0, x, 0, 1, 0, y, 0, 0, 1, z, 0, 0, 0, 1)
        End Function

        Friend Shared Function Scaling(x As Double, y As Double, z As Double) As Matrix4D
            Return New Matrix4D(x, 0, 0, 0, 0, y, 0, 0, 0, 0, z, 0, 0, 0, 0, 1)
        End Function
    End Class

End Namespace
