' Plugs into the CAD library's wireframe generation to capture entity geometry as VeltaNo
' polylines for one graphical block instead of drawing it. The library invokes the CreatePath and
' CreateShape overrides per rendered entity. Both skip entities already in the tools'
' ImportedEntities and entities on disabled layers. Both then pass the geometry and the block
' given to the constructor to CreateVeltaNoPolylineFromDxfPolyline4D.
Imports WW.Cad.Drawing
Imports WW.Cad.Model.Entities
Imports WW.Drawing
Imports WW.Math.Geometry
Imports WW.Math

Public Class VeltaNoDWGCoordinatesCollector : Inherits BaseWireframeGraphicsFactory
    Private _CurrentDWGTools As VeltaNoDWGTools
    Private ReadOnly Property VeltaNoBlockBeingGenerated As VeltaNoGraphicalBlock
    Private ReadOnly Property CurrentDWGTools As VeltaNoDWGTools
        Get
            Return _CurrentDWGTools
        End Get
    End Property
    Public Sub New(ByVal VeltaNoBlockBeingGenerated As VeltaNoGraphicalBlock, CurrentDWGTools As VeltaNoDWGTools)
        Me._VeltaNoBlockBeingGenerated = VeltaNoBlockBeingGenerated
        _CurrentDWGTools = CurrentDWGTools
    End Sub
    Public Overrides Sub CreatePath(entity As DxfEntity, drawContext As DrawContext.Wireframe, color As ArgbColor, forText As Boolean, polylines As System.Collections.Generic.IList(Of Polyline4D), fill As Boolean, correctForBackgroundColor As Boolean)
        If CurrentDWGTools.ImportedEntities.Contains(entity) Then Exit Sub
        If Not entity.Layer.Enabled Then Exit Sub
        CurrentDWGTools.CreateVeltaNoPolylineFromDxfPolyline4D(VeltaNoBlockBeingGenerated, polylines, entity)
    End Sub

    Public Overrides Sub CreateShape(entity As DxfEntity, drawContext As DrawContext.Wireframe, color As ArgbColor, forText As Boolean, shape As IShape4D)
        If CurrentDWGTools.ImportedEntities.Contains(entity) Then Exit Sub
        If Not entity.Layer.Enabled Then Exit Sub
        ' Text entities are dropped only on the shape path, and the exact-type comparison lets
        ' subclasses of DxfText or DxfMText through.
        If entity.GetType() Is GetType(DxfText) OrElse entity.GetType() Is GetType(DxfMText) Then Exit Sub

        ' The shape is first converted to 4D polylines so both overrides feed the same conversion
        ' call.
        CurrentDWGTools.CreateVeltaNoPolylineFromDxfPolyline4D(VeltaNoBlockBeingGenerated, shape.ToPolylines4D(-0.01), entity)
    End Sub

End Class
