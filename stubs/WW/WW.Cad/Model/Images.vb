' Stand-in for DxfImage and DxfWipeout of WW.Cad.Model.Entities in the commercial DWG/DXF library
' WW.Cad.dll: a raster image placed in the drawing, and a wipeout (a polygon that masks what lies
' under it, stored as DXF stores it: a 1x1 "image" with a polygonal clip boundary), with only the
' members the program calls.

Namespace WW.Cad.Model.Entities

    <Flags()>
    Public Enum ImageDisplayFlags
        ShowImage = 1
        ShowImageWhenNotAlignedWithScreen = 2
    End Enum

    Public Class DxfImage
        Inherits DxfEntity

        Private _BoundaryVertices As New List(Of Point2D)

        Public Property ImageDef As DxfImageDef
        ''' <summary>The image's lower-left corner.</summary>
        Public Property InsertionPoint As Point3D
        Public Property ImageDisplayFlags As ImageDisplayFlags = ImageDisplayFlags.ShowImage
        ''' <summary>The width of one pixel, as a vector along the image's bottom edge.</summary>
        Public Property XAxis As Vector3D = New Vector3D(1, 0, 0)
        ''' <summary>The height of one pixel, as a vector along the image's left edge.</summary>
        Public Property YAxis As Vector3D = New Vector3D(0, 1, 0)

        ''' <summary>The image's size in pixels, from its definition.</summary>
        Public ReadOnly Property Size As Size2D
            Get
                If ImageDef Is Nothing Then Return New Size2D(1, 1)
                Return ImageDef.Size
            End Get
        End Property

        ''' <summary>The clip boundary in pixel coordinates (origin at the image's top-left): two
        ''' opposite corners.</summary>
        Friend ReadOnly Property BoundaryVertices As List(Of Point2D)
            Get
                Return _BoundaryVertices
            End Get
        End Property

        ''' <summary>Sets the clip boundary to the whole image.</summary>
        Public Sub SetDefaultBoundaryVertices()
            _BoundaryVertices = New List(Of Point2D) From {New Point2D(-0.5, -0.5), New Point2D(Size.X - 0.5, Size.Y - 0.5)}
        End Sub

        ''' <summary>Moves, turns or scales the image by the matrix.</summary>
        Public Sub TransformMe(config As WW.Cad.Drawing.TransformConfig, matrix As Matrix4D)
            InsertionPoint = matrix.Transform(InsertionPoint)
            XAxis = matrix.Transform(XAxis)
            YAxis = matrix.Transform(YAxis)
        End Sub

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            Dim Width As Vector3D = XAxis * Size.X
            Dim Height As Vector3D = YAxis * Size.Y
            points.Add(InsertionPoint)
            points.Add(InsertionPoint + Width)
            points.Add(InsertionPoint + Height)
            points.Add(InsertionPoint + Width + Height)
        End Sub
    End Class

    Public Class DxfWipeout
        Inherits DxfEntity

        Private ReadOnly _BoundaryVertices As New List(Of Point2D)

        ''' <summary>The lower-left corner of the polygon's box.</summary>
        Friend Property InsertionPoint As Point3D
        ''' <summary>The box's width, as a vector.</summary>
        Friend Property XAxis As Vector3D = New Vector3D(1, 0, 0)
        ''' <summary>The box's height, as a vector.</summary>
        Friend Property YAxis As Vector3D = New Vector3D(0, 1, 0)

        ''' <summary>The closed polygon in the box's own coordinates: -0.5 to 0.5, Y downwards.</summary>
        Friend ReadOnly Property BoundaryVertices As List(Of Point2D)
            Get
                Return _BoundaryVertices
            End Get
        End Property

        ''' <summary>Sets the masked area to the polygon through these points.</summary>
        Public Sub SetWipeoutPolygon(points As List(Of Point2D))
            _BoundaryVertices.Clear()
            If points Is Nothing OrElse points.Count = 0 Then Return
            Dim MinX As Double = points.Min(Function(p) p.X)
            Dim MinY As Double = points.Min(Function(p) p.Y)
            Dim Width As Double = points.Max(Function(p) p.X) - MinX
            Dim Height As Double = points.Max(Function(p) p.Y) - MinY
            If Width = 0 Then Width = 1
            If Height = 0 Then Height = 1
            InsertionPoint = New Point3D(MinX, MinY, 0)
            XAxis = New Vector3D(Width, 0, 0)
            YAxis = New Vector3D(0, Height, 0)
            For Each CurrentPoint In points
                _BoundaryVertices.Add(New Point2D((CurrentPoint.X - MinX) / Width - 0.5, 0.5 - (CurrentPoint.Y - MinY) / Height))
            Next
            ' The boundary is closed by repeating its first point.
            Dim First As Point2D = _BoundaryVertices(0)
            Dim Last As Point2D = _BoundaryVertices(_BoundaryVertices.Count - 1)
            If First.X <> Last.X OrElse First.Y <> Last.Y Then _BoundaryVertices.Add(First)
        End Sub

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            points.Add(InsertionPoint)
            points.Add(InsertionPoint + XAxis + YAxis)
        End Sub
    End Class

End Namespace
