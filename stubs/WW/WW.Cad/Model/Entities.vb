' Stand-in for the entities of WW.Cad.Model.Entities in the commercial DWG/DXF library WW.Cad.dll:
' the drawing's graphical objects with only the members the program calls (the export builds
' them, the import reads them). Angles are in radians, as the program gives them; DxfWriter writes
' degrees where DXF wants degrees.

Namespace WW.Cad.Model.Entities

    Public MustInherit Class DxfEntity
        ''' <summary>Set to the model's layer "0" when the entity is added without one.</summary>
        Public Property Layer As DxfLayer

        Public Property Color As EntityColor = EntityColor.ByLayer

        ''' <summary>Nothing or the ByLayer line type: the layer's line type applies.</summary>
        Public Property LineType As DxfLineType

        ''' <summary>Adds points whose box holds the entity (for the extents).</summary>
        Friend MustOverride Sub AddPoints(points As List(Of Point3D))

        ''' <summary>Points around an arc of an ellipse or circle, every 5°, ends included.</summary>
        Friend Shared Sub AddArcPoints(points As List(Of Point3D), center As Point3D, majorAxis As Vector3D, ratio As Double, startAngle As Double, endAngle As Double)
            Dim Minor As New Vector3D(-majorAxis.Y * ratio, majorAxis.X * ratio, 0)
            While endAngle <= startAngle
                endAngle += 2 * System.Math.PI
            End While
            Dim Steps As Integer = CInt(System.Math.Ceiling((endAngle - startAngle) / (System.Math.PI / 36)))
            For i As Integer = 0 To Steps
                Dim Angle As Double = startAngle + (endAngle - startAngle) * i / Steps
                points.Add(center + majorAxis * System.Math.Cos(Angle) + Minor * System.Math.Sin(Angle))
            Next
        End Sub
    End Class

    ''' <summary>The model's entities; an entity added without a layer goes on layer "0".</summary>
    Public Class DxfEntityCollection
        Inherits System.Collections.ObjectModel.Collection(Of DxfEntity)

        Private ReadOnly _Model As DxfModel

        Friend Sub New(model As DxfModel)
            _Model = model
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As DxfEntity)
            If item.Layer Is Nothing Then item.Layer = _Model.Layers(DxfLayer.DefaultLayerName)
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class DxfLine
        Inherits DxfEntity

        Public Sub New(start As Point3D, [end] As Point3D)
            Me.Start = start
            Me.End = [end]
        End Sub

        Public Property Start As Point3D
        Public Property [End] As Point3D

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            points.Add(Start)
            points.Add([End])
        End Sub
    End Class

    Public Class DxfVertex2D
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Property X As Double
        Public Property Y As Double
    End Class

    ''' <summary>A 2D polyline (DXF POLYLINE with VERTEX entities).</summary>
    Public Class DxfPolyline2D
        Inherits DxfEntity

        Private ReadOnly _Vertices As New List(Of DxfVertex2D)

        Public ReadOnly Property Vertices As List(Of DxfVertex2D)
            Get
                Return _Vertices
            End Get
        End Property

        ''' <summary>Width at each segment's start, for every segment.</summary>
        Public Property DefaultStartWidth As Double
        ''' <summary>Width at each segment's end, for every segment.</summary>
        Public Property DefaultEndWidth As Double
        Public Property Closed As Boolean

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            For Each CurrentVertex In _Vertices
                points.Add(New Point3D(CurrentVertex.X, CurrentVertex.Y, 0))
            Next
        End Sub
    End Class

    Public Enum SplineType
        ''' <summary>Degree 3 (DXF smooth-surface type 6).</summary>
        CubicBSpline = 6
    End Enum

    ''' <summary>A B-spline curve given by its control points (written as a DXF SPLINE).</summary>
    Public Class DxfPolyline2DSpline
        Inherits DxfEntity

        Private ReadOnly _SplineType As SplineType
        Private ReadOnly _ControlPoints As New List(Of DxfVertex2D)

        Public Sub New(splineType As SplineType)
            _SplineType = splineType
        End Sub

        Friend ReadOnly Property Degree As Integer
            Get
                Return 3
            End Get
        End Property

        Public ReadOnly Property ControlPoints As List(Of DxfVertex2D)
            Get
                Return _ControlPoints
            End Get
        End Property

        Public Property Closed As Boolean

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            ' The curve lies inside the hull of its control points.
            For Each CurrentVertex In _ControlPoints
                points.Add(New Point3D(CurrentVertex.X, CurrentVertex.Y, 0))
            Next
        End Sub
    End Class

    ''' <summary>A lightweight polyline (DXF LWPOLYLINE); a vertex's bulge makes the segment after
    ''' it an arc (bulge = tan(included angle / 4), positive counter-clockwise).</summary>
    Public Class DxfLwPolyline
        Inherits DxfEntity

        Public Class Vertex
            Friend Sub New(position As Point2D)
                Me.Position = position
            End Sub

            Friend Property Position As Point2D
            Public Property Bulge As Double
        End Class

        Private ReadOnly _Vertices As New List(Of Vertex)

        Public Sub New(points As List(Of Point2D))
            For Each CurrentPoint In points
                _Vertices.Add(New Vertex(CurrentPoint))
            Next
        End Sub

        Public ReadOnly Property Vertices As List(Of Vertex)
            Get
                Return _Vertices
            End Get
        End Property

        Public Property Closed As Boolean

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            For Each CurrentVertex In _Vertices
                points.Add(New Point3D(CurrentVertex.Position.X, CurrentVertex.Position.Y, 0))
            Next
        End Sub
    End Class

    Public Class DxfCircle
        Inherits DxfEntity

        Public Sub New(center As Point2D, radius As Double)
            Me.Center = New Point3D(center.X, center.Y, 0)
            Me.Radius = radius
        End Sub

        Public Property Center As Point3D
        Public Property Radius As Double

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            points.Add(Center + New Vector3D(-Radius, -Radius, 0))
            points.Add(Center + New Vector3D(Radius, Radius, 0))
        End Sub
    End Class

    Public Class DxfArc
        Inherits DxfEntity

        ''' <summary>Angles in radians, counter-clockwise from start to end.</summary>
        Public Sub New(center As Point3D, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
        End Sub

        Public Property Center As Point3D
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            AddArcPoints(points, Center, New Vector3D(Radius, 0, 0), 1, StartAngle, EndAngle)
        End Sub
    End Class

    Public Class DxfEllipse
        Inherits DxfEntity

        ''' <summary>A full ellipse: majorAxis goes from the centre to the end of the major axis, and
        ''' the minor axis is that length times the ratio.</summary>
        Public Sub New(center As Point3D, majorAxis As Vector3D, minorToMajorRatio As Double)
            Me.Center = center
            Me.MajorAxis = majorAxis
            Me.MinorAxisRatio = minorToMajorRatio
        End Sub

        Public Property Center As Point3D
        Public Property MajorAxis As Vector3D
        Public Property MinorAxisRatio As Double
        ' Parameters of the drawn part, in radians; 0 to 2π is the whole ellipse.
        Friend Property StartParameter As Double = 0
        Friend Property EndParameter As Double = 2 * System.Math.PI

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            AddArcPoints(points, Center, MajorAxis, MinorAxisRatio, StartParameter, EndParameter)
        End Sub
    End Class

    Public Enum TextHorizontalAlignment As Short
        Left = 0
        Center = 1
        Right = 2
        Aligned = 3
        Middle = 4
        Fit = 5
    End Enum

    ''' <summary>A single line of text (DXF TEXT).</summary>
    Public Class DxfText
        Inherits DxfEntity

        Public Sub New(text As String, position As Point3D)
            Me.Text = text
            AlignmentPoint1 = position
        End Sub

        Friend Property Text As String

        ''' <summary>The insertion point.</summary>
        Public Property AlignmentPoint1 As Point3D
        ''' <summary>The point the text is aligned on when the alignment is not Left.</summary>
        Public Property AlignmentPoint2 As Point3D
        Public Property HorizontalAlignment As TextHorizontalAlignment = TextHorizontalAlignment.Left
        ''' <summary>In radians, counter-clockwise.</summary>
        Public Property Rotation As Double
        Public Property Height As Double = 2.5
        ''' <summary>Nothing means the model's "Standard" style.</summary>
        Public Property Style As DxfTextStyle

        ''' <summary>The text with its %% control codes turned into the characters they stand for.</summary>
        Public ReadOnly Property SimplifiedText As String
            Get
                Return TextCodes.Simplify(Text, False)
            End Get
        End Property

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            points.Add(AlignmentPoint1)
        End Sub
    End Class

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    ''' <summary>Text of one or more paragraphs with inline formatting (DXF MTEXT).</summary>
    Public Class DxfMText
        Inherits DxfEntity

        Public Sub New(text As String, insertionPoint As Point3D)
            Me.Text = text
            Me.InsertionPoint = insertionPoint
        End Sub

        ''' <summary>The text with its MTEXT formatting codes; "\P" starts a paragraph.</summary>
        Friend Property Text As String

        Public Property InsertionPoint As Point3D
        Public Property AttachmentPoint As AttachmentPoint = AttachmentPoint.TopLeft
        Public Property Height As Double = 2.5
        Public Property Style As DxfTextStyle
        ''' <summary>The text's direction.</summary>
        Public Property XAxis As Vector3D = New Vector3D(1, 0, 0)

        ''' <summary>The text without its formatting codes; paragraph breaks stay "\P".</summary>
        Public ReadOnly Property SimplifiedText As String
            Get
                Return TextCodes.Simplify(Text, True)
            End Get
        End Property

        Friend Overrides Sub AddPoints(points As List(Of Point3D))
            points.Add(InsertionPoint)
        End Sub
    End Class

    ''' <summary>Removes the control codes of TEXT (%%d, %%p, %%c, %%u...) and MTEXT (\f...;, \H...;,
    ''' braces...) from a text.</summary>
    Friend NotInheritable Class TextCodes
        Private Sub New()
        End Sub

        Friend Shared Function Simplify(source As String, isMText As Boolean) As String
            If source Is Nothing Then Return ""
            Dim Result As New System.Text.StringBuilder
            Dim i As Integer = 0
            While i < source.Length
                Dim c As Char = source(i)
                If c = "%"c AndAlso i + 2 < source.Length AndAlso source(i + 1) = "%"c Then
                    Dim Code As Char = Char.ToLowerInvariant(source(i + 2))
                    i += 3
                    Select Case Code
                        Case "d"c : Result.Append(ChrW(&HB0))
                        Case "p"c : Result.Append(ChrW(&HB1))
                        Case "c"c : Result.Append(ChrW(&H2300))
                        Case "%"c : Result.Append("%"c)
                        Case "u"c, "o"c, "k"c
                        Case Else
                            If Char.IsDigit(Code) Then
                                Dim Digits As String = Code
                                While Digits.Length < 3 AndAlso i < source.Length AndAlso Char.IsDigit(source(i))
                                    Digits &= source(i)
                                    i += 1
                                End While
                                Result.Append(ChrW(CInt(Digits)))
                            Else
                                Result.Append("%%").Append(Code)
                            End If
                    End Select
                    Continue While
                End If
                If isMText Then
                    If c = "{"c OrElse c = "}"c Then
                        i += 1
                        Continue While
                    End If
                    If c = "\"c AndAlso i + 1 < source.Length Then
                        Dim Code As Char = source(i + 1)
                        Select Case Code
                            Case "P"c
                                Result.Append("\P")
                                i += 2
                            Case "\"c, "{"c, "}"c
                                Result.Append(Code)
                                i += 2
                            Case "~"c
                                Result.Append(" "c)
                                i += 2
                            Case "S"c
                                ' Stacked text "\Snumerator^denominator;" shows as numerator/denominator.
                                Dim EndIndex As Integer = source.IndexOf(";"c, i)
                                If EndIndex < 0 Then EndIndex = source.Length
                                Result.Append(source.Substring(i + 2, EndIndex - i - 2).Replace("^"c, "/"c).Replace("#"c, "/"c))
                                i = EndIndex + 1
                            Case "A"c, "C"c, "c"c, "F"c, "f"c, "H"c, "Q"c, "T"c, "W"c, "p"c
                                Dim EndIndex As Integer = source.IndexOf(";"c, i)
                                i = If(EndIndex < 0, source.Length, EndIndex + 1)
                            Case Else
                                ' \L \l \O \o \K \k \N \X and the like switch formatting only.
                                i += 2
                        End Select
                        Continue While
                    End If
                End If
                Result.Append(c)
                i += 1
            End While
            Return Result.ToString()
        End Function
    End Class

End Namespace
