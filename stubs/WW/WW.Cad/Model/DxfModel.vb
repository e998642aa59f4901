' Stand-in for the drawing model of WW.Cad.Model in the commercial DWG/DXF library WW.Cad.dll:
' a drawing held in memory (entities, layers, line types, text styles, images, the root
' dictionary and the header), with only the members the program calls. DxfWriter and DxfReader
' (WW.Cad.IO) turn it into an ASCII DXF file and back.

Namespace WW.Cad.Model

    ''' <summary>The file version a model is written as.</summary>
    Public Enum DxfVersion
        ''' <summary>AutoCAD 2010 format (AC1024).</summary>
        Dxf24 = 24
    End Enum

    ''' <summary>The drawing's insertion units, as the header variable $INSUNITS numbers them.</summary>
    Public Enum DrawingUnits
        Unitless = 0
        Inches = 1
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Microns = 13
    End Enum

    Public Class DxfHeader
        Public Property InsUnits As DrawingUnits = DrawingUnits.Unitless

        ' Set by DxfModel.ZoomExtents: the extents of all entities.
        Friend Property HasExtents As Boolean
        Friend Property ExtMin As Point3D
        Friend Property ExtMax As Point3D
    End Class

    Public Class DxfModel
        Implements IDisposable

        Private ReadOnly _Version As DxfVersion
        Private ReadOnly _Header As New DxfHeader
        Private ReadOnly _DictionaryRoot As New DxfDictionary
        Private ReadOnly _LineTypes As New DxfTableCollection(Of DxfLineType)
        Private ReadOnly _Layers As New DxfTableCollection(Of DxfLayer)
        Private ReadOnly _TextStyles As New DxfTableCollection(Of DxfTextStyle)
        Private ReadOnly _Images As New List(Of DxfImageDef)
        Private ReadOnly _Entities As DxfEntityCollection

        ''' <summary>A new model holds what every drawing has: the line types ByBlock, ByLayer and
        ''' Continuous, the layer "0" and the text style "Standard".</summary>
        Public Sub New(version As DxfVersion)
            _Version = version
            _LineTypes.Add(New DxfLineType(DxfLineType.ByBlockName, "", New Double() {}))
            _LineTypes.Add(New DxfLineType(DxfLineType.ByLayerName, "", New Double() {}))
            _LineTypes.Add(New DxfLineType(DxfLineType.ContinuousName, "Solid line", New Double() {}))
            _Layers.Add(New DxfLayer(DxfLayer.DefaultLayerName))
            _TextStyles.Add(New DxfTextStyle(DxfTextStyle.StandardName, "arial.ttf"))
            _Entities = New DxfEntityCollection(Me)
        End Sub

        Friend ReadOnly Property Version As DxfVersion
            Get
                Return _Version
            End Get
        End Property

        Public ReadOnly Property Header As DxfHeader
            Get
                Return _Header
            End Get
        End Property

        Public ReadOnly Property DictionaryRoot As DxfDictionary
            Get
                Return _DictionaryRoot
            End Get
        End Property

        Public ReadOnly Property LineTypes As DxfTableCollection(Of DxfLineType)
            Get
                Return _LineTypes
            End Get
        End Property

        Public ReadOnly Property Layers As DxfTableCollection(Of DxfLayer)
            Get
                Return _Layers
            End Get
        End Property

        Public ReadOnly Property TextStyles As DxfTableCollection(Of DxfTextStyle)
            Get
                Return _TextStyles
            End Get
        End Property

        ''' <summary>The image definitions the IMAGE entities refer to.</summary>
        Public ReadOnly Property Images As List(Of DxfImageDef)
            Get
                Return _Images
            End Get
        End Property

        Public ReadOnly Property Entities As DxfEntityCollection
            Get
                Return _Entities
            End Get
        End Property

        ''' <summary>Sets the header's extents (and so the view a CAD program opens the file with) to
        ''' the box around all entities.</summary>
        Public Sub ZoomExtents()
            Dim Bounds As New Bounds3D
            Dim Points As New List(Of Point3D)
            For Each CurrentEntity In _Entities
                CurrentEntity.AddPoints(Points)
            Next
            For Each CurrentPoint In Points
                Bounds.Update(CurrentPoint)
            Next
            _Header.HasExtents = Bounds.Initialized
            _Header.ExtMin = Bounds.Corner1
            _Header.ExtMax = Bounds.Corner2
        End Sub

        ''' <summary>Empties the model; it is not used afterwards.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Entities.Clear()
            _Images.Clear()
            _DictionaryRoot.Entries.Clear()
            _TextStyles.Clear()
            _Layers.Clear()
            _LineTypes.Clear()
        End Sub
    End Class

    ''' <summary>Holds the named colours. The program reads WW.Cad.Model.Color.ByLayer.ColorIndex;
    ''' Color is a member of this module rather than a type so that, in the program's files that
    ''' import WW.Cad.Model, a bare Color still means System.Drawing.Color.</summary>
    <HideModuleName()>
    Public Module ModelColors
        Public ReadOnly Color As New NamedColors
    End Module

    Public NotInheritable Class NamedColors
        Friend Sub New()
        End Sub

        ''' <summary>The colour of an entity drawn in its layer's colour (index 256).</summary>
        Public ReadOnly Property ByLayer As EntityColor
            Get
                Return EntityColor.ByLayer
            End Get
        End Property
    End Class

End Namespace
