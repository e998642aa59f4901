' Stand-in for the drawing settings and the wireframe factory base of WW.Cad.Drawing in the
' commercial DWG/DXF library WW.Cad.dll. The library's renderer is not rebuilt (see
' GDIGraphics3D); these types carry only what the program names.

Namespace WW.Cad.Drawing

    ''' <summary>How a model is drawn on screen.</summary>
    Public Class GraphicsConfig
        ''' <summary>A black background.</summary>
        Public Shared ReadOnly Property BlackBackgroundCorrectForBackColor As GraphicsConfig
            Get
                Return New GraphicsConfig With {.BackColor = System.Drawing.Color.Black}
            End Get
        End Property

        Friend Property BackColor As System.Drawing.Color
    End Class

    ''' <summary>Options of DxfImage.TransformMe; the stand-in has none to set.</summary>
    Public Class TransformConfig
    End Class

    ''' <summary>What a drawing factory is handed while a model is drawn.</summary>
    Public Class DrawContext
        ''' <summary>The context of a wireframe (outline) drawing.</summary>
        Public Class Wireframe
            Inherits DrawContext
        End Class
    End Class

    ''' <summary>A colour as one ARGB integer.</summary>
    Public Structure ArgbColor
        Public Argb As Integer
    End Structure

    ''' <summary>The base of a factory that receives each entity's outline while a model is drawn as
    ''' a wireframe. The library's renderer that calls it is not part of this stand-in.</summary>
    Public MustInherit Class BaseWireframeGraphicsFactory
        ''' <summary>Receives an entity's outline as polylines.</summary>
        Public MustOverride Sub CreatePath(entity As DxfEntity, drawContext As DrawContext.Wireframe, color As ArgbColor, forText As Boolean, polylines As IList(Of WW.Math.Geometry.Polyline4D), fill As Boolean, correctForBackgroundColor As Boolean)

        ''' <summary>Receives an entity's outline as a shape.</summary>
        Public MustOverride Sub CreateShape(entity As DxfEntity, drawContext As DrawContext.Wireframe, color As ArgbColor, forText As Boolean, shape As WW.Math.Geometry.IShape4D)
    End Class

End Namespace
