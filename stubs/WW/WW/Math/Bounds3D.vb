' Stand-in for Bounds3D of WW.Math in the commercial DWG/DXF library WW.dll: an axis-aligned box
' that grows to hold the points given to it.

Namespace WW.Math

    Public Class Bounds3D
        Private _Initialized As Boolean
        Private _Corner1 As Point3D
        Private _Corner2 As Point3D

        ''' <summary>False until a first point is added; the corners are then both the origin.</summary>
        Friend ReadOnly Property Initialized As Boolean
            Get
                Return _Initialized
            End Get
        End Property

        ''' <summary>The lowest X, Y and Z.</summary>
        Public ReadOnly Property Corner1 As Point3D
            Get
                Return _Corner1
            End Get
        End Property

        ''' <summary>The highest X, Y and Z.</summary>
        Public ReadOnly Property Corner2 As Point3D
            Get
                Return _Corner2
            End Get
        End Property

        Public ReadOnly Property Center As Point3D
            Get
                Return New Point3D((_Corner1.X + _Corner2.X) / 2, (_Corner1.Y + _Corner2.Y) / 2, (_Corner1.Z + _Corner2.Z) / 2)
            End Get
        End Property

        Friend Sub Update(p As Point3D)
            If Not _Initialized Then
                _Corner1 = p
                _Corner2 = p
                _Initialized = True
                Return
            End If
            _Corner1 = New Point3D(System.Math.Min(_Corner1.X, p.X), System.Math.Min(_Corner1.Y, p.Y), System.Math.Min(_Corner1.Z, p.Z))
            _Corner2 = New Point3D(System.Math.Max(_Corner2.X, p.X), System.Math.Max(_Corner2.Y, p.Y), System.Math.Max(_Corner2.Z, p.Z))
        End Sub
    End Class

End Namespace
