' Stand-in for the table records of WW.Cad.Model.Tables in the commercial DWG/DXF library
' WW.Cad.dll: layers, line types and text styles, with only the members the program calls.

Namespace WW.Cad.Model.Tables

    ''' <summary>A named entry of one of the drawing's tables.</summary>
    Public MustInherit Class DxfTableRecord
        Private _Name As String

        Protected Sub New(name As String)
            _Name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _Name
        End Function
    End Class

    ''' <summary>The records of one table. Looking a record up by name ignores case, as DXF does,
    ''' and gives Nothing when there is none.</summary>
    Public Class DxfTableCollection(Of T As DxfTableRecord)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                For Each CurrentRecord In Me
                    If String.Equals(CurrentRecord.Name, name, StringComparison.OrdinalIgnoreCase) Then Return CurrentRecord
                Next
                Return Nothing
            End Get
        End Property
    End Class

    Public Class DxfLayer
        Inherits DxfTableRecord

        Friend Const DefaultLayerName As String = "0"

        Friend Sub New(name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>The colour its ByLayer entities are drawn in: white/black (index 7) by default.</summary>
        Public Property Color As EntityColor = EntityColor.FromIndex(7)

        ''' <summary>False when the layer is switched off or frozen: its entities are not shown.</summary>
        Public Property Enabled As Boolean = True

        Friend Property LineTypeName As String = DxfLineType.ContinuousName
    End Class

    Public Class DxfLineType
        Inherits DxfTableRecord

        Friend Const ByBlockName As String = "ByBlock"
        Friend Const ByLayerName As String = "ByLayer"
        Friend Const ContinuousName As String = "Continuous"

        Private ReadOnly _Description As String
        Private ReadOnly _Elements As Double()

        ''' <summary>A dash pattern: positive elements are dashes, negative ones gaps, 0 a dot.</summary>
        Public Sub New(name As String, description As String, elements As Double())
            MyBase.New(name)
            _Description = If(description, "")
            _Elements = If(elements, New Double() {})
        End Sub

        Friend ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Friend ReadOnly Property Elements As Double()
            Get
                Return _Elements
            End Get
        End Property
    End Class

    Public Class DxfTextStyle
        Inherits DxfTableRecord

        Friend Const StandardName As String = "Standard"

        Private ReadOnly _FontFilename As String
        Private _FontFamily As System.Drawing.FontFamily

        Public Sub New(name As String, fontFilename As String)
            MyBase.New(name)
            _FontFilename = If(fontFilename, "")
        End Sub

        Friend ReadOnly Property FontFilename As String
            Get
                Return _FontFilename
            End Get
        End Property

        ''' <summary>The installed font family named by the font file ("arial.ttf" gives Arial), else
        ''' the one named like the style, else the generic sans-serif family.</summary>
        Public ReadOnly Property FontFamily As System.Drawing.FontFamily
            Get
                If _FontFamily Is Nothing Then
                    For Each CandidateName In New String() {System.IO.Path.GetFileNameWithoutExtension(_FontFilename), Name}
                        If String.IsNullOrEmpty(CandidateName) Then Continue For
                        Dim Installed = System.Drawing.FontFamily.Families.FirstOrDefault(Function(f) String.Equals(f.Name, CandidateName, StringComparison.OrdinalIgnoreCase))
                        If Installed IsNot Nothing Then
                            _FontFamily = Installed
                            Exit For
                        End If
                    Next
                    If _FontFamily Is Nothing Then _FontFamily = System.Drawing.FontFamily.GenericSansSerif
                End If
                Return _FontFamily
            End Get
        End Property
    End Class

End Namespace
