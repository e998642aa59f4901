Imports System.Windows.Forms
Imports WW
Imports WW.Cad.Base
Imports WW.Cad.Drawing
Imports WW.Cad.Drawing.GDI
Imports WW.Cad.Geometry
Imports WW.Cad.IO
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model.Objects
Imports WW.Cad.Model.Tables
Imports WW.Drawing
Imports WW.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Brush
Imports System.Drawing.Imaging
Imports WW.Drawing.Animation
Imports WW.Drawing.Colors
Imports WW.Cad.Export.Svg

Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock


End Class
