' Stand-in for the points, vectors and sizes of WW.Math in the commercial DWG/DXF library WW.dll:
' only the members the program and the other stand-in assemblies use, written from those callers.
' None of them converts implicitly from System.Drawing.Point or PointF: that would make the
' program's Point3D/PointF overloads ambiguous.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("WW.Cad")>

Namespace WW.Math

    ''' <summary>A point in the XY plane.</summary>
    Public Structure Point2D
        Public X As Double
        Public Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    ''' <summary>A point in space.</summary>
    Public Structure Point3D
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(p As Point3D, v As Vector3D) As Point3D
            Return New Point3D(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(a As Point3D, b As Point3D) As Vector3D
            Return New Vector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    ''' <summary>A direction or offset in the XY plane.</summary>
    Public Structure Vector2D
        Public X As Double
        Public Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    ''' <summary>A direction or offset in space.</summary>
    Public Structure Vector3D
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return System.Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        ''' <summary>The vector scaled to length 1; the zero vector stays zero.</summary>
        Public ReadOnly Property Direction As Vector3D
            Get
                Dim CurrentLength As Double = Length
                If CurrentLength = 0 Then Return Me
                Return New Vector3D(X / CurrentLength, Y / CurrentLength, Z / CurrentLength)
            End Get
        End Property

        ''' <summary>Angle of the vector's XY projection from the X axis, in radians (-π to π).</summary>
        Public Function GetAngleXY() As Double
            Return System.Math.Atan2(Y, X)
        End Function

        Public Shared Operator *(v As Vector3D, factor As Double) As Vector3D
            Return New Vector3D(v.X * factor, v.Y * factor, v.Z * factor)
        End Operator
    End Structure

    ''' <summary>A homogeneous point; converting it to a Point3D divides by W.</summary>
    Public Structure Vector4D
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public W As Double

        Public Sub New(x As Double, y As Double, z As Double, w As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Public Shared Narrowing Operator CType(v As Vector4D) As Point3D
            If v.W = 0 OrElse v.W = 1 Then Return New Point3D(v.X, v.Y, v.Z)
            Return New Point3D(v.X / v.W, v.Y / v.W, v.Z / v.W)
        End Operator
    End Structure

    ''' <summary>A width (X) and height (Y), such as an image's size in pixels.</summary>
    Public Structure Size2D
        Public X As Double
        Public Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

End Namespace
