' Stand-in for DxfHatch of WW.Cad.Model.Entities in the commercial DWG/DXF library WW.Cad.dll: a
' solid fill bounded by paths of line and elliptic-arc edges, with only the members the program
' calls.

Namespace WW.Cad.Model.Entities

    ''' <summary>
    ''' Holds a hatch's boundary paths, each a list of line and elliptic-arc edges, and feeds the
    ''' model's extents by having every edge add its points: a line edge its two ends, and an
    ''' ellipse edge points at most 5° apart from DxfEntity.AddArcPoints, which ignores
    ''' CounterClockWise.
    ''' </summary>
    <Flags()>
    Public Enum BoundaryPathType
        [Default] = 0
    End Enum

    Public Class DxfHatch
        Inherits DxfEntity

        Private ReadOnly _BoundaryPaths As New List(Of BoundaryPath)

        Public ReadOnly Property BoundaryPaths As List(Of BoundaryPath)
            Get
                Return _BoundaryPaths
            End Get
        End Property

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            For Each CurrentPath In _BoundaryPaths
                For Each CurrentEdge In CurrentPath.Edges
                    CurrentEdge.AddPoints(points)
                Next
            Next
        End Sub

        ''' <summary>One closed boundary: its edges run end to end.</summary>
        Public Class BoundaryPath
            Private ReadOnly _Edges As New List(Of Edge)

            Public Property Type As BoundaryPathType = BoundaryPathType.Default

            Public ReadOnly Property Edges As List(Of Edge)
                Get
                    Return _Edges
                End Get
            End Property

            Public MustInherit Class Edge
                Friend MustOverride Sub AddPoints(points As List(Of Point3D))
            End Class

            Public Class LineEdge
                Inherits Edge

                Private ReadOnly _Start As Point2D
                Private ReadOnly _End As Point2D

                Public Sub New(start As Point2D, [end] As Point2D)
                    _Start = start
                    _End = [end]
                End Sub

                Friend ReadOnly Property Start As Point2D
                    Get
                        Return _Start
                    End Get
                End Property

                Friend ReadOnly Property [End] As Point2D
                    Get
                        Return _End
                    End Get
                End Property

                Friend Overrides Sub AddPoints(points As List(Of Point3D))
                    points.Add(New Point3D(_Start.X, _Start.Y, 0))
                    points.Add(New Point3D(_End.X, _End.Y, 0))
                End Sub
            End Class

            ''' <summary>An arc of an ellipse; angles in radians.</summary>
            Public Class EllipseEdge
                Inherits Edge

                Public Property Center As Point2D
                ''' <summary>The end of the major axis, relative to the centre.</summary>
                Public Property MajorAxisEndPoint As Vector2D
                Public Property MinorToMajorRatio As Double = 1
                Public Property CounterClockWise As Boolean = True
                Public Property StartAngle As Double
                Public Property EndAngle As Double = 2 * System.Math.PI

                Friend Overrides Sub AddPoints(points As List(Of Point3D))
                    DxfEntity.AddArcPoints(points, New Point3D(Center.X, Center.Y, 0), New Vector3D(MajorAxisEndPoint.X, MajorAxisEndPoint.Y, 0), MinorToMajorRatio, StartAngle, EndAngle)
                End Sub
            End Class
        End Class
    End Class

End Namespace
