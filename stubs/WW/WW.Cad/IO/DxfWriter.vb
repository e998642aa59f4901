' Stand-in for DxfWriter of WW.Cad.IO in the commercial DWG/DXF library WW.Cad.dll: writes a model
' as an ASCII DXF file (AutoCAD 2010, AC1024, UTF-8): HEADER ($INSUNITS, extents, handle seed),
' CLASSES, TABLES (VPORT, LTYPE, LAYER, STYLE, VIEW, UCS, APPID, DIMSTYLE, BLOCK_RECORD), BLOCKS,
' ENTITIES (LINE, POLYLINE, SPLINE, LWPOLYLINE, CIRCLE, ARC, ELLIPSE, TEXT, MTEXT, HATCH, IMAGE,
' WIPEOUT) and OBJECTS (root dictionary, image dictionary and definitions, raster and wipeout
' variables), as group-code/value pairs.

Imports System.Globalization

Namespace WW.Cad.IO

    Public NotInheritable Class DxfWriter
        Private Const ModelSpace As String = "*Model_Space"
        Private Const PaperSpace As String = "*Paper_Space"
        Private Const WipeoutApplication As String = "WipeOut|AutoCAD Express Tool|expresstools@autodesk.com"

        Private ReadOnly _Model As DxfModel
        Private _Output As New System.Text.StringBuilder
        Private ReadOnly _Handles As New Dictionary(Of Object, String)
        Private _NextHandle As Integer = 1

        ' What the file holds: the model's records plus those its entities use without them being
        ' in the model's tables.
        Private ReadOnly _LineTypes As New List(Of DxfLineType)
        Private ReadOnly _Layers As New List(Of DxfLayer)
        Private ReadOnly _TextStyles As New List(Of DxfTextStyle)
        Private ReadOnly _ImageDefs As New List(Of DxfImageDef)

        Private Sub New(model As DxfModel)
            _Model = model
            _LineTypes.AddRange(model.LineTypes)
            _Layers.AddRange(model.Layers)
            _TextStyles.AddRange(model.TextStyles)
            _ImageDefs.AddRange(model.Images)
            For Each CurrentEntity In model.Entities
                If CurrentEntity.Layer IsNot Nothing AndAlso FindByName(_Layers, CurrentEntity.Layer.Name) Is Nothing Then _Layers.Add(CurrentEntity.Layer)
                If CurrentEntity.LineType IsNot Nothing AndAlso FindByName(_LineTypes, CurrentEntity.LineType.Name) Is Nothing Then _LineTypes.Add(CurrentEntity.LineType)
                Dim Style As DxfTextStyle = Nothing
                If TypeOf CurrentEntity Is DxfText Then Style = DirectCast(CurrentEntity, DxfText).Style
                If TypeOf CurrentEntity Is DxfMText Then Style = DirectCast(CurrentEntity, DxfMText).Style
                If Style IsNot Nothing AndAlso FindByName(_TextStyles, Style.Name) Is Nothing Then _TextStyles.Add(Style)
                Dim Image As DxfImage = TryCast(CurrentEntity, DxfImage)
                If Image IsNot Nothing AndAlso Image.ImageDef IsNot Nothing AndAlso Not _ImageDefs.Contains(Image.ImageDef) Then _ImageDefs.Add(Image.ImageDef)
            Next
        End Sub

        ''' <summary>Writes the model to the file, replacing it.</summary>
        Public Shared Sub Write(filePath As String, model As DxfModel)
            Dim Writer As New DxfWriter(model)
            ' The sections are written first so that the header's handle seed is above every handle.
            Dim Sections As String = Writer.WriteSections()
            Dim Header As String = Writer.WriteHeader()
            System.IO.File.WriteAllText(filePath, Header & Sections, New System.Text.UTF8Encoding(False))
        End Sub

        Private Shared Function FindByName(Of T As DxfTableRecord)(records As List(Of T), name As String) As T
            Return records.FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

#Region "Pairs and handles"
        Private Sub Pair(code As Integer, value As String)
            _Output.Append(code.ToString(CultureInfo.InvariantCulture).PadLeft(3)).Append(vbCrLf)
            _Output.Append(value).Append(vbCrLf)
        End Sub

        Private Sub Pair(code As Integer, value As Integer)
            Pair(code, value.ToString(CultureInfo.InvariantCulture))
        End Sub

        Private Sub Pair(code As Integer, value As Double)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = 0
            Pair(code, value.ToString("0.0###############", CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>Writes X, Y and Z under code, code + 10 and code + 20.</summary>
        Private Sub Coordinates(code As Integer, x As Double, y As Double, z As Double)
            Pair(code, x)
            Pair(code + 10, y)
            Pair(code + 20, z)
        End Sub

        Private Sub Coordinates(code As Integer, p As Point3D)
            Coordinates(code, p.X, p.Y, p.Z)
        End Sub

        Private Sub Coordinates(code As Integer, v As Vector3D)
            Coordinates(code, v.X, v.Y, v.Z)
        End Sub

        ''' <summary>The handle (hexadecimal) of an object, given on first use.</summary>
        Private Function Handle(key As Object) As String
            Dim Result As String = Nothing
            If Not _Handles.TryGetValue(key, Result) Then
                Result = NewHandle()
                _Handles.Add(key, Result)
            End If
            Return Result
        End Function

        Private Function NewHandle() As String
            Dim Result As String = _NextHandle.ToString("X", CultureInfo.InvariantCulture)
            _NextHandle += 1
            Return Result
        End Function

        Private Sub BeginSection(name As String)
            Pair(0, "SECTION")
            Pair(2, name)
        End Sub

        Private Sub EndSection()
            Pair(0, "ENDSEC")
        End Sub
#End Region

#Region "Header"
        Private Function WriteHeader() As String
            _Output = New System.Text.StringBuilder
            BeginSection("HEADER")
            Pair(9, "$ACADVER")
            Pair(1, "AC10" & CInt(_Model.Version).ToString(CultureInfo.InvariantCulture))
            Pair(9, "$DWGCODEPAGE")
            Pair(3, "ANSI_1252")
            Pair(9, "$INSBASE")
            Coordinates(10, 0, 0, 0)
            Pair(9, "$EXTMIN")
            If _Model.Header.HasExtents Then Coordinates(10, _Model.Header.ExtMin) Else Coordinates(10, 1.0E+20, 1.0E+20, 1.0E+20)
            Pair(9, "$EXTMAX")
            If _Model.Header.HasExtents Then Coordinates(10, _Model.Header.ExtMax) Else Coordinates(10, -1.0E+20, -1.0E+20, -1.0E+20)
            Pair(9, "$INSUNITS")
            Pair(70, CInt(_Model.Header.InsUnits))
            Pair(9, "$HANDSEED")
            Pair(5, NewHandle())
            EndSection()
            Return _Output.ToString()
        End Function
#End Region

        Private Function WriteSections() As String
            _Output = New System.Text.StringBuilder
            WriteClasses()
            WriteTables()
            WriteBlocks()
            BeginSection("ENTITIES")
            For Each CurrentEntity In _Model.Entities
                WriteEntity(CurrentEntity)
            Next
            EndSection()
            WriteObjects()
            Pair(0, "EOF")
            Return _Output.ToString()
        End Function

        Private Sub WriteClasses()
            BeginSection("CLASSES")
            For Each CurrentClass In New String()() {
                    New String() {"IMAGE", "AcDbRasterImage", "ISM", "127", "1"},
                    New String() {"IMAGEDEF", "AcDbRasterImageDef", "ISM", "0", "0"},
                    New String() {"RASTERVARIABLES", "AcDbRasterVariables", "ISM", "0", "0"},
                    New String() {"WIPEOUT", "AcDbWipeout", WipeoutApplication, "127", "1"},
                    New String() {"WIPEOUTVARIABLES", "AcDbWipeoutVariables", WipeoutApplication, "0", "0"}}
                Pair(0, "CLASS")
                Pair(1, CurrentClass(0))
                Pair(2, CurrentClass(1))
                Pair(3, CurrentClass(2))
                Pair(90, CurrentClass(3))
                Pair(91, 0)
                Pair(280, 0)
                Pair(281, CurrentClass(4))
            Next
            EndSection()
        End Sub

#Region "Tables"
        Private Sub BeginTable(name As String, count As Integer)
            Pair(0, "TABLE")
            Pair(2, name)
            Pair(5, Handle("TABLE:" & name))
            Pair(330, "0")
            Pair(100, "AcDbSymbolTable")
            Pair(70, count)
        End Sub

        Private Sub BeginRecord(tableName As String, key As Object, subclass As String, name As String)
            Pair(0, tableName)
            ' DIMSTYLE records keep their handle under 105.
            Pair(If(tableName = "DIMSTYLE", 105, 5), Handle(key))
            Pair(330, Handle("TABLE:" & tableName))
            Pair(100, "AcDbSymbolTableRecord")
            Pair(100, subclass)
            Pair(2, name)
            Pair(70, 0)
        End Sub

        Private Sub WriteTables()
            BeginSection("TABLES")

            ' The view a CAD program opens the file with: the extents, with a small margin.
            BeginTable("VPORT", 1)
            BeginRecord("VPORT", "VPORT:*Active", "AcDbViewportTableRecord", "*Active")
            Dim Center As New Point3D(0, 0, 0)
            Dim ViewHeight As Double = 1
            Const AspectRatio As Double = 1.5
            If _Model.Header.HasExtents Then
                Dim Min As Point3D = _Model.Header.ExtMin
                Dim Max As Point3D = _Model.Header.ExtMax
                Center = New Point3D((Min.X + Max.X) / 2, (Min.Y + Max.Y) / 2, 0)
                ViewHeight = System.Math.Max(Max.Y - Min.Y, (Max.X - Min.X) / AspectRatio) * 1.05
                If ViewHeight <= 0 Then ViewHeight = 1
            End If
            Pair(10, 0.0) : Pair(20, 0.0)
            Pair(11, 1.0) : Pair(21, 1.0)
            Pair(12, Center.X) : Pair(22, Center.Y)
            Coordinates(16, 0, 0, 1)
            Pair(40, ViewHeight)
            Pair(41, AspectRatio)
            Pair(0, "ENDTAB")

            BeginTable("LTYPE", _LineTypes.Count)
            For Each CurrentLineType In _LineTypes
                BeginRecord("LTYPE", CurrentLineType, "AcDbLinetypeTableRecord", CurrentLineType.Name)
                Pair(3, CurrentLineType.Description)
                Pair(72, 65)
                Pair(73, CurrentLineType.Elements.Length)
                Pair(40, CurrentLineType.Elements.Sum(Function(e) System.Math.Abs(e)))
                For Each CurrentElement In CurrentLineType.Elements
                    Pair(49, CurrentElement)
                    Pair(74, 0)
                Next
            Next
            Pair(0, "ENDTAB")

            BeginTable("LAYER", _Layers.Count)
            For Each CurrentLayer In _Layers
                BeginRecord("LAYER", CurrentLayer, "AcDbLayerTableRecord", CurrentLayer.Name)
                ' A layer that is switched off has a negative colour number.
                Dim LayerColor As EntityColor = If(CurrentLayer.Color, EntityColor.FromIndex(7))
                Dim Index As Integer = LayerColor.NearestIndex()
                If Index < 1 OrElse Index > 255 Then Index = 7
                Pair(62, If(CurrentLayer.Enabled, Index, -Index))
                If LayerColor.IsTrueColor Then Pair(420, LayerColor.Rgb24)
                Dim LineTypeName As String = If(FindByName(_LineTypes, CurrentLayer.LineTypeName) Is Nothing, DxfLineType.ContinuousName, CurrentLayer.LineTypeName)
                Pair(6, LineTypeName)
                Pair(370, -3)
            Next
            Pair(0, "ENDTAB")

            BeginTable("STYLE", _TextStyles.Count)
            For Each CurrentStyle In _TextStyles
                BeginRecord("STYLE", CurrentStyle, "AcDbTextStyleTableRecord", CurrentStyle.Name)
                Pair(40, 0.0)
                Pair(41, 1.0)
                Pair(50, 0.0)
                Pair(71, 0)
                Pair(42, 2.5)
                Pair(3, CurrentStyle.FontFilename)
                Pair(4, "")
            Next
            Pair(0, "ENDTAB")

            ' The VIEW and UCS tables are always written empty in this stub, whatever views and
            ' user coordinate systems the model holds; the WW.Cad writer writes the model's
            ' records.
            BeginTable("VIEW", 0)
            Pair(0, "ENDTAB")
            BeginTable("UCS", 0)
            Pair(0, "ENDTAB")

            BeginTable("APPID", 1)
            BeginRecord("APPID", "APPID:ACAD", "AcDbRegAppTableRecord", "ACAD")
            Pair(0, "ENDTAB")

            ' Only a fixed Standard dimension style with no variables is written here, and the
            ' model's own dimension styles are ignored, unlike the WW.Cad writer, which writes the
            ' model's DIMSTYLE records.
            BeginTable("DIMSTYLE", 1)
            Pair(100, "AcDbDimStyleTable")
            BeginRecord("DIMSTYLE", "DIMSTYLE:Standard", "AcDbDimStyleTableRecord", "Standard")
            Pair(0, "ENDTAB")

            BeginTable("BLOCK_RECORD", 2)
            For Each CurrentName In New String() {ModelSpace, PaperSpace}
                Pair(0, "BLOCK_RECORD")
                Pair(5, Handle("BLOCK_RECORD:" & CurrentName))
                Pair(330, Handle("TABLE:BLOCK_RECORD"))
                Pair(100, "AcDbSymbolTableRecord")
                Pair(100, "AcDbBlockTableRecord")
                Pair(2, CurrentName)
            Next
            Pair(0, "ENDTAB")

            EndSection()
        End Sub
#End Region

        ''' <summary>
        ''' This stub writes only the model-space and paper-space blocks, both empty, and none of
        ''' the model's own block definitions, whereas the WW.Cad writer writes the model's blocks.
        ''' </summary>
        Private Sub WriteBlocks()
            BeginSection("BLOCKS")
            For Each CurrentName In New String() {ModelSpace, PaperSpace}
                Dim Owner As String = Handle("BLOCK_RECORD:" & CurrentName)
                Pair(0, "BLOCK")
                Pair(5, Handle("BLOCK:" & CurrentName))
                Pair(330, Owner)
                Pair(100, "AcDbEntity")
                If CurrentName = PaperSpace Then Pair(67, 1)
                Pair(8, DxfLayer.DefaultLayerName)
                Pair(100, "AcDbBlockBegin")
                Pair(2, CurrentName)
                Pair(70, 0)
                Coordinates(10, 0, 0, 0)
                Pair(3, CurrentName)
                Pair(1, "")
                Pair(0, "ENDBLK")
                Pair(5, Handle("ENDBLK:" & CurrentName))
                Pair(330, Owner)
                Pair(100, "AcDbEntity")
                If CurrentName = PaperSpace Then Pair(67, 1)
                Pair(8, DxfLayer.DefaultLayerName)
                Pair(100, "AcDbBlockEnd")
            Next
            EndSection()
        End Sub

#Region "Entities"
        ''' <summary>Writes the pairs every entity starts with: type, handle, owner, layer, line type
        ''' and colour (the last two only when not ByLayer), then the entity's subclass marker.</summary>
        Private Sub BeginEntity(type As String, entity As DxfEntity, subclass As String)
            Pair(0, type)
            Pair(5, Handle(entity))
            Pair(330, Handle("BLOCK_RECORD:" & ModelSpace))
            Pair(100, "AcDbEntity")
            WriteEntityLayerAndColor(entity)
            Pair(100, subclass)
        End Sub

        Private Sub WriteEntityLayerAndColor(entity As DxfEntity)
            Pair(8, If(entity.Layer Is Nothing, DxfLayer.DefaultLayerName, entity.Layer.Name))
            If entity.LineType IsNot Nothing AndAlso Not String.Equals(entity.LineType.Name, DxfLineType.ByLayerName, StringComparison.OrdinalIgnoreCase) Then Pair(6, entity.LineType.Name)
            If entity.Color IsNot Nothing AndAlso entity.Color.ColorIndex <> EntityColor.ByLayerIndex Then
                Pair(62, entity.Color.NearestIndex())
                If entity.Color.IsTrueColor Then Pair(420, entity.Color.Rgb24)
            End If
        End Sub

        Private Shared Function StyleName(style As DxfTextStyle) As String
            Return If(style Is Nothing, DxfTextStyle.StandardName, style.Name)
        End Function

        Private Shared Function ToDegrees(radians As Double) As Double
            Return radians * 180 / System.Math.PI
        End Function

        ''' <summary>
        ''' Any entity type without a Case here, such as points or block inserts, is skipped without
        ''' a word in this stub, while the WW.Cad writer writes every entity type its model
        ''' supports.
        ''' </summary>
        Private Sub WriteEntity(entity As DxfEntity)
            Select Case True
                Case TypeOf entity Is DxfLine
                    Dim Line As DxfLine = DirectCast(entity, DxfLine)
                    BeginEntity("LINE", Line, "AcDbLine")
                    Coordinates(10, Line.Start)
                    Coordinates(11, Line.End)

                Case TypeOf entity Is DxfPolyline2D
                    WritePolyline2D(DirectCast(entity, DxfPolyline2D))

                Case TypeOf entity Is DxfPolyline2DSpline
                    WriteSpline(DirectCast(entity, DxfPolyline2DSpline))

                Case TypeOf entity Is DxfLwPolyline
                    Dim Polyline As DxfLwPolyline = DirectCast(entity, DxfLwPolyline)
                    BeginEntity("LWPOLYLINE", Polyline, "AcDbPolyline")
                    Pair(90, Polyline.Vertices.Count)
                    Pair(70, If(Polyline.Closed, 1, 0))
                    For Each CurrentVertex In Polyline.Vertices
                        Pair(10, CurrentVertex.Position.X)
                        Pair(20, CurrentVertex.Position.Y)
                        If CurrentVertex.Bulge <> 0 Then Pair(42, CurrentVertex.Bulge)
                    Next

                Case TypeOf entity Is DxfCircle
                    Dim Circle As DxfCircle = DirectCast(entity, DxfCircle)
                    BeginEntity("CIRCLE", Circle, "AcDbCircle")
                    Coordinates(10, Circle.Center)
                    Pair(40, Circle.Radius)

                Case TypeOf entity Is DxfArc
                    Dim Arc As DxfArc = DirectCast(entity, DxfArc)
                    BeginEntity("ARC", Arc, "AcDbCircle")
                    Coordinates(10, Arc.Center)
                    Pair(40, Arc.Radius)
                    Pair(100, "AcDbArc")
                    Pair(50, ToDegrees(Arc.StartAngle))
                    Pair(51, ToDegrees(Arc.EndAngle))

                Case TypeOf entity Is DxfEllipse
                    Dim Ellipse As DxfEllipse = DirectCast(entity, DxfEllipse)
                    BeginEntity("ELLIPSE", Ellipse, "AcDbEllipse")
                    Coordinates(10, Ellipse.Center)
                    Coordinates(11, Ellipse.MajorAxis)
                    Coordinates(210, 0, 0, 1)
                    Pair(40, Ellipse.MinorAxisRatio)
                    Pair(41, Ellipse.StartParameter)
                    Pair(42, Ellipse.EndParameter)

                Case TypeOf entity Is DxfText
                    Dim Text As DxfText = DirectCast(entity, DxfText)
                    BeginEntity("TEXT", Text, "AcDbText")
                    Coordinates(10, Text.AlignmentPoint1)
                    Pair(40, Text.Height)
                    ' A value holds one line: line breaks become spaces.
                    Pair(1, If(Text.Text, "").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " "))
                    Pair(50, ToDegrees(Text.Rotation))
                    Pair(7, StyleName(Text.Style))
                    If Text.HorizontalAlignment <> TextHorizontalAlignment.Left Then
                        Pair(72, CInt(Text.HorizontalAlignment))
                        Coordinates(11, Text.AlignmentPoint2)
                    End If
                    Pair(100, "AcDbText")

                Case TypeOf entity Is DxfMText
                    Dim MText As DxfMText = DirectCast(entity, DxfMText)
                    BeginEntity("MTEXT", MText, "AcDbMText")
                    Coordinates(10, MText.InsertionPoint)
                    Pair(40, MText.Height)
                    Pair(41, 0.0)
                    Pair(71, CInt(MText.AttachmentPoint))
                    Pair(72, 1)
                    ' Line breaks become paragraph codes; the text goes in pieces of 250 characters,
                    ' all but the last under 3.
                    Dim Value As String = If(MText.Text, "").Replace(vbCrLf, "\P").Replace(vbCr, "\P").Replace(vbLf, "\P")
                    While Value.Length > 250
                        Pair(3, Value.Substring(0, 250))
                        Value = Value.Substring(250)
                    End While
                    Pair(1, Value)
                    Pair(7, StyleName(MText.Style))
                    Coordinates(11, MText.XAxis)

                Case TypeOf entity Is DxfHatch
                    WriteHatch(DirectCast(entity, DxfHatch))

                Case TypeOf entity Is DxfImage
                    Dim Image As DxfImage = DirectCast(entity, DxfImage)
                    BeginEntity("IMAGE", Image, "AcDbRasterImage")
                    Dim Boundary As List(Of Point2D) = Image.BoundaryVertices
                    If Boundary.Count < 2 Then Boundary = New List(Of Point2D) From {New Point2D(-0.5, -0.5), New Point2D(Image.Size.X - 0.5, Image.Size.Y - 0.5)}
                    WriteRasterPart(Image.InsertionPoint, Image.XAxis, Image.YAxis, Image.Size, If(Image.ImageDef Is Nothing, "0", Handle(Image.ImageDef)), CInt(Image.ImageDisplayFlags), 0, 1, Boundary)

                Case TypeOf entity Is DxfWipeout
                    Dim Wipeout As DxfWipeout = DirectCast(entity, DxfWipeout)
                    BeginEntity("WIPEOUT", Wipeout, "AcDbWipeout")
                    ' Shown, shown when not aligned, clipped; the boundary is a polygon.
                    WriteRasterPart(Wipeout.InsertionPoint, Wipeout.XAxis, Wipeout.YAxis, New Size2D(1, 1), "0", 7, 1, 2, Wipeout.BoundaryVertices)
            End Select
        End Sub

        Private Sub WritePolyline2D(polyline As DxfPolyline2D)
            BeginEntity("POLYLINE", polyline, "AcDb2dPolyline")
            Pair(66, 1)
            Coordinates(10, 0, 0, 0)
            Pair(70, If(polyline.Closed, 1, 0))
            Pair(40, polyline.DefaultStartWidth)
            Pair(41, polyline.DefaultEndWidth)
            Dim Owner As String = Handle(polyline)
            For Each CurrentVertex In polyline.Vertices
                Pair(0, "VERTEX")
                Pair(5, Handle(CurrentVertex))
                Pair(330, Owner)
                Pair(100, "AcDbEntity")
                WriteEntityLayerAndColor(polyline)
                Pair(100, "AcDbVertex")
                Pair(100, "AcDb2dVertex")
                Coordinates(10, CurrentVertex.X, CurrentVertex.Y, 0)
                Pair(70, 0)
            Next
            Pair(0, "SEQEND")
            Pair(5, NewHandle())
            Pair(330, Owner)
            Pair(100, "AcDbEntity")
            WriteEntityLayerAndColor(polyline)
        End Sub

        ''' <summary>A cubic (or, with fewer points, lower degree) B-spline on the control points:
        ''' clamped at both ends when open; when closed, the first points are repeated with uniform
        ''' knots so the curve closes smoothly.</summary>
        Private Sub WriteSpline(spline As DxfPolyline2DSpline)
            Dim Points As List(Of Point3D) = spline.ControlPoints.Select(Function(v) New Point3D(v.X, v.Y, 0)).ToList()
            If Points.Count < 2 Then Return
            Dim Degree As Integer = System.Math.Min(spline.Degree, Points.Count - 1)
            Dim Knots As New List(Of Double)
            If spline.Closed AndAlso Points.Count > Degree Then
                Points.AddRange(Points.GetRange(0, Degree))
                For i As Integer = 0 To Points.Count + Degree
                    Knots.Add(i)
                Next
            Else
                For i As Integer = 0 To Degree
                    Knots.Add(0)
                Next
                For i As Integer = 1 To Points.Count - Degree - 1
                    Knots.Add(i)
                Next
                For i As Integer = 0 To Degree
                    Knots.Add(Points.Count - Degree)
                Next
            End If
            BeginEntity("SPLINE", spline, "AcDbSpline")
            Coordinates(210, 0, 0, 1)
            Pair(70, 8)
            Pair(71, Degree)
            Pair(72, Knots.Count)
            Pair(73, Points.Count)
            Pair(74, 0)
            Pair(42, 0.0000001)
            Pair(43, 0.0000001)
            For Each CurrentKnot In Knots
                Pair(40, CurrentKnot)
            Next
            For Each CurrentPoint In Points
                Coordinates(10, CurrentPoint)
            Next
        End Sub

        ''' <summary>A solid fill: its boundary paths of line and elliptic-arc edges.</summary>
        Private Sub WriteHatch(hatch As DxfHatch)
            BeginEntity("HATCH", hatch, "AcDbHatch")
            Coordinates(10, 0, 0, 0)
            Coordinates(210, 0, 0, 1)
            Pair(2, "SOLID")
            Pair(70, 1)
            Pair(71, 0)
            Pair(91, hatch.BoundaryPaths.Count)
            For Each CurrentPath In hatch.BoundaryPaths
                Pair(92, CInt(CurrentPath.Type))
                Pair(93, CurrentPath.Edges.Count)
                For Each CurrentEdge In CurrentPath.Edges
                    Dim Line = TryCast(CurrentEdge, DxfHatch.BoundaryPath.LineEdge)
                    If Line IsNot Nothing Then
                        Pair(72, 1)
                        Pair(10, Line.Start.X) : Pair(20, Line.Start.Y)
                        Pair(11, Line.End.X) : Pair(21, Line.End.Y)
                    End If
                    Dim Ellipse = TryCast(CurrentEdge, DxfHatch.BoundaryPath.EllipseEdge)
                    If Ellipse IsNot Nothing Then
                        Pair(72, 3)
                        Pair(10, Ellipse.Center.X) : Pair(20, Ellipse.Center.Y)
                        Pair(11, Ellipse.MajorAxisEndPoint.X) : Pair(21, Ellipse.MajorAxisEndPoint.Y)
                        Pair(40, Ellipse.MinorToMajorRatio)
                        Pair(50, ToDegrees(Ellipse.StartAngle))
                        Pair(51, ToDegrees(Ellipse.EndAngle))
                        Pair(73, If(Ellipse.CounterClockWise, 1, 0))
                    End If
                Next
                Pair(97, 0)
            Next
            Pair(75, 0)
            Pair(76, 1)
            Pair(98, 0)
        End Sub

        ''' <summary>The part IMAGE and WIPEOUT share: placement, pixel vectors, size, definition,
        ''' display flags, clipping and the clip boundary (type 1 rectangle, 2 polygon).</summary>
        Private Sub WriteRasterPart(insertionPoint As Point3D, xAxis As Vector3D, yAxis As Vector3D, size As Size2D, imageDefHandle As String, displayFlags As Integer, clipping As Integer, boundaryType As Integer, boundary As List(Of Point2D))
            Pair(90, 0)
            Coordinates(10, insertionPoint)
            Coordinates(11, xAxis)
            Coordinates(12, yAxis)
            Pair(13, size.X)
            Pair(23, size.Y)
            Pair(340, imageDefHandle)
            Pair(70, displayFlags)
            Pair(280, clipping)
            Pair(281, 50)
            Pair(282, 50)
            Pair(283, 0)
            Pair(71, boundaryType)
            Pair(91, boundary.Count)
            For Each CurrentVertex In boundary
                Pair(14, CurrentVertex.X)
                Pair(24, CurrentVertex.Y)
            Next
        End Sub
#End Region

#Region "Objects"
        Private Sub BeginDictionary(key As Object, owner As String)
            Pair(0, "DICTIONARY")
            Pair(5, Handle(key))
            Pair(330, owner)
            Pair(100, "AcDbDictionary")
            Pair(281, 1)
        End Sub

        Private Sub WriteObjects()
            BeginSection("OBJECTS")
            Dim Root As String = Handle(_Model.DictionaryRoot)
            ' The variables objects are the root entries a model holds besides groups and images.
            Dim RootEntries = _Model.DictionaryRoot.Entries.Where(Function(e) TypeOf e.Value Is DxfWipeoutVariables OrElse TypeOf e.Value Is DxfRasterVariables).ToList()

            BeginDictionary(_Model.DictionaryRoot, "0")
            Pair(3, "ACAD_GROUP")
            Pair(350, Handle("ACAD_GROUP"))
            If _ImageDefs.Count > 0 Then
                Pair(3, "ACAD_IMAGE_DICT")
                Pair(350, Handle("ACAD_IMAGE_DICT"))
            End If
            For Each CurrentEntry In RootEntries
                Pair(3, CurrentEntry.Name)
                Pair(350, Handle(CurrentEntry.Value))
            Next

            BeginDictionary("ACAD_GROUP", Root)

            If _ImageDefs.Count > 0 Then
                BeginDictionary("ACAD_IMAGE_DICT", Root)
                ' Each definition is named after its file; a repeated name gets a number.
                Dim UsedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each CurrentImageDef In _ImageDefs
                    Dim BaseName As String = System.IO.Path.GetFileNameWithoutExtension(If(CurrentImageDef.Filename, "").Replace("\"c, "/"c))
                    If BaseName = "" Then BaseName = "Image"
                    Dim Name As String = BaseName
                    Dim Number As Integer = 1
                    While Not UsedNames.Add(Name)
                        Number += 1
                        Name = BaseName & Number.ToString(CultureInfo.InvariantCulture)
                    End While
                    Pair(3, Name)
                    Pair(350, Handle(CurrentImageDef))
                Next
            End If

            For Each CurrentEntry In RootEntries
                Select Case True
                    Case TypeOf CurrentEntry.Value Is DxfWipeoutVariables
                        Pair(0, "WIPEOUTVARIABLES")
                        Pair(5, Handle(CurrentEntry.Value))
                        Pair(330, Root)
                        Pair(100, "AcDbWipeoutVariables")
                        Pair(70, If(DirectCast(CurrentEntry.Value, DxfWipeoutVariables).DisplayFrame, 1, 0))
                    Case TypeOf CurrentEntry.Value Is DxfRasterVariables
                        Pair(0, "RASTERVARIABLES")
                        Pair(5, Handle(CurrentEntry.Value))
                        Pair(330, Root)
                        Pair(100, "AcDbRasterVariables")
                        Pair(90, 0)
                        Pair(70, CInt(DirectCast(CurrentEntry.Value, DxfRasterVariables).ImageDisplayFrameFlag))
                        Pair(71, 1)
                        Pair(72, 0)
                End Select
            Next

            For Each CurrentImageDef In _ImageDefs
                Pair(0, "IMAGEDEF")
                Pair(5, Handle(CurrentImageDef))
                Pair(330, Handle("ACAD_IMAGE_DICT"))
                Pair(100, "AcDbRasterImageDef")
                Pair(90, 0)
                Pair(1, If(CurrentImageDef.Filename, ""))
                Pair(10, CurrentImageDef.Size.X)
                Pair(20, CurrentImageDef.Size.Y)
                Pair(11, 1.0)
                Pair(21, 1.0)
                Pair(280, If(CurrentImageDef.ImageIsLoaded, 1, 0))
                Pair(281, 0)
            Next
            EndSection()
        End Sub
#End Region
    End Class

End Namespace
