' Stand-in for Polyline4D and IShape4D of WW.Math.Geometry in the commercial DWG/DXF library
' WW.dll: the shapes a wireframe drawing factory is handed (only VeltaNoDWGCoordinatesCollector
' names them).

Namespace WW.Math.Geometry

    ''' <summary>A polyline of homogeneous points, open or closed.</summary>
    Public Class Polyline4D
        Inherits List(Of Vector4D)

        Public Property Closed As Boolean
    End Class

    ''' <summary>A shape that can be flattened into polylines.</summary>
    Public Interface IShape4D
        ''' <summary>The shape as polylines whose distance from the true outline stays under the epsilon.</summary>
        Function ToPolylines4D(shapeFlattenEpsilon As Double) As IList(Of Polyline4D)
    End Interface

End Namespace
