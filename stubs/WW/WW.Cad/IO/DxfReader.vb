' Stand-in for DxfReader of WW.Cad.IO in the commercial DWG/DXF library WW.Cad.dll: reads an ASCII
' DXF file into a model. It reads the header's $INSUNITS, the LTYPE, LAYER and STYLE tables, and
' the model-space entities the program imports: LINE, 2D POLYLINE, CIRCLE, ARC, ELLIPSE, TEXT and
' MTEXT, each with its layer, colour, line type and (for text) style. Other entities and sections
' are skipped. A file that is not DXF text gives an exception.

Imports System.Globalization

Namespace WW.Cad.IO

    ''' <summary>
    ''' Read turns the file's bytes into text, splits its lines into code and value pairs, and
    ''' ReadModel walks those pairs with one shared index, sending each SECTION by name to its
    ''' reader. NextRecord cuts TABLES and ENTITIES into records, each a code-0 pair plus the pairs
    ''' that follow it. ReadTableRecord and ReadEntity then fill one model. Layers, line types and
    ''' text styles that an entity names but the tables lack are created as they are needed. A
    ''' POLYLINE also takes the VERTEX and SEQEND records that follow it.
    ''' </summary>
    Public NotInheritable Class DxfReader
        Private Structure GroupPair
            Public Code As Integer
            Public Value As String
        End Structure

        ''' <summary>One record: a code-0 pair (its type) and the pairs up to the next code 0.</summary>
        Private NotInheritable Class Record
            Friend ReadOnly Pairs As New List(Of GroupPair)

            Friend ReadOnly Property Type As String
                Get
                    Return Pairs(0).Value.Trim()
                End Get
            End Property

            Friend Function Has(code As Integer) As Boolean
                Return Pairs.Skip(1).Any(Function(p) p.Code = code)
            End Function

            ''' <summary>The values of every pair with this code, in order, "\U+XXXX" escapes decoded.</summary>
            Friend Function All(code As Integer) As List(Of String)
                Return Pairs.Skip(1).Where(Function(p) p.Code = code).Select(Function(p) DecodeUnicode(p.Value)).ToList()
            End Function

            Friend Function Text(code As Integer, defaultValue As String) As String
                Dim Values = All(code)
                Return If(Values.Count = 0, defaultValue, Values(0))
            End Function

            Friend Function Number(code As Integer, defaultValue As Double) As Double
                Dim Result As Double
                If Double.TryParse(Text(code, "").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, Result) Then Return Result
                Return defaultValue
            End Function

            Friend Function Int(code As Integer, defaultValue As Integer) As Integer
                Return CInt(System.Math.Truncate(Number(code, defaultValue)))
            End Function

            Friend Function Point(code As Integer) As Point3D
                Return New Point3D(Number(code, 0), Number(code + 10, 0), Number(code + 20, 0))
            End Function

            Friend Function Vector(code As Integer) As Vector3D
                Return New Vector3D(Number(code, 0), Number(code + 10, 0), Number(code + 20, 0))
            End Function

            Private Shared Function DecodeUnicode(value As String) As String
                Return System.Text.RegularExpressions.Regex.Replace(value, "\\U\+([0-9A-Fa-f]{4})", Function(m) ChrW(Integer.Parse(m.Groups(1).Value, NumberStyles.HexNumber, CultureInfo.InvariantCulture)))
            End Function
        End Class

        Private ReadOnly _Pairs As List(Of GroupPair)
        Private _Index As Integer
        Private ReadOnly _Model As New DxfModel(DxfVersion.Dxf24)

        Private Sub New(pairs As List(Of GroupPair))
            _Pairs = pairs
        End Sub

        ''' <summary>Reads the DXF file into a new model.</summary>
        Public Shared Function Read(filePath As String) As DxfModel
            Return New DxfReader(ReadPairs(DecodeText(System.IO.File.ReadAllBytes(filePath)))).ReadModel()
        End Function

        ''' <summary>DXF of AutoCAD 2007 and later is UTF-8; older files use the Windows code page.</summary>
        Private Shared Function DecodeText(bytes As Byte()) As String
            Const BinaryDxfSentinel As String = "AutoCAD Binary DXF"
            ' Binary DXF is refused in this stub, whereas WW.Cad's DxfReader reads both ASCII and
            ' binary DXF.
            If bytes.Length >= BinaryDxfSentinel.Length AndAlso System.Text.Encoding.ASCII.GetString(bytes, 0, BinaryDxfSentinel.Length) = BinaryDxfSentinel Then
                Throw New System.IO.InvalidDataException("Binary DXF files cannot be read; save the drawing as ASCII DXF.")
            End If
            Dim Text As String
            Try
                Text = New System.Text.UTF8Encoding(False, True).GetString(bytes)
            Catch ex As System.Text.DecoderFallbackException
                Text = System.Text.Encoding.GetEncoding(1252).GetString(bytes)
            End Try
            Return Text.TrimStart(ChrW(&HFEFF))
        End Function

        Private Shared Function ReadPairs(text As String) As List(Of GroupPair)
            Dim Lines As String() = text.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            Dim Result As New List(Of GroupPair)
            For i As Integer = 0 To Lines.Length - 2 Step 2
                Dim Code As Integer
                If Not Integer.TryParse(Lines(i).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, Code) Then
                    ' A blank last line ends the file; anything else is not DXF.
                    If Lines(i).Trim() = "" AndAlso i >= Lines.Length - 2 Then Exit For
                    Throw New System.IO.InvalidDataException("Line " & (i + 1).ToString(CultureInfo.InvariantCulture) & " is not a DXF group code: " & Lines(i))
                End If
                Result.Add(New GroupPair With {.Code = Code, .Value = Lines(i + 1)})
            Next
            Return Result
        End Function

        Private Function IsMarker(value As String) As Boolean
            Return _Index < _Pairs.Count AndAlso _Pairs(_Index).Code = 0 AndAlso _Pairs(_Index).Value.Trim() = value
        End Function

        ''' <summary>The record at the current pair, which has code 0; moves past it.</summary>
        Private Function NextRecord() As Record
            Dim Result As New Record
            Result.Pairs.Add(_Pairs(_Index))
            _Index += 1
            While _Index < _Pairs.Count AndAlso _Pairs(_Index).Code <> 0
                Result.Pairs.Add(_Pairs(_Index))
                _Index += 1
            End While
            Return Result
        End Function

        Private Function ReadModel() As DxfModel
            Dim SectionFound As Boolean = False
            While _Index < _Pairs.Count AndAlso Not IsMarker("EOF")
                If IsMarker("SECTION") AndAlso _Index + 1 < _Pairs.Count Then
                    SectionFound = True
                    Dim Name As String = _Pairs(_Index + 1).Value.Trim()
                    _Index += 2
                    Select Case Name
                        Case "HEADER" : ReadHeader()
                        Case "TABLES" : ReadRecords(AddressOf ReadTableRecord)
                        Case "ENTITIES" : ReadRecords(AddressOf ReadEntity)
                        ' BLOCKS, OBJECTS and every other section are skipped here, so block
                        ' definitions and layouts are not read, unlike the library's reader.
                        Case Else : SkipSection()
                    End Select
                Else
                    _Index += 1
                End If
            End While
            If Not SectionFound Then Throw New System.IO.InvalidDataException("The file holds no DXF section.")
            Return _Model
        End Function

        Private Sub ReadHeader()
            While _Index < _Pairs.Count AndAlso Not IsMarker("ENDSEC")
                Dim Current As GroupPair = _Pairs(_Index)
                _Index += 1
                If Current.Code = 9 AndAlso Current.Value.Trim() = "$INSUNITS" AndAlso _Index < _Pairs.Count Then
                    Dim Units As Integer
                    If Integer.TryParse(_Pairs(_Index).Value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, Units) Then _Model.Header.InsUnits = CType(Units, DrawingUnits)
                End If
            End While
            _Index += 1
        End Sub

        Private Sub SkipSection()
            While _Index < _Pairs.Count AndAlso Not IsMarker("ENDSEC") AndAlso Not IsMarker("EOF")
                _Index += 1
            End While
            If IsMarker("ENDSEC") Then _Index += 1
        End Sub

        ''' <summary>Hands each record of the section to the reader, up to ENDSEC.</summary>
        Private Sub ReadRecords(reader As Action(Of Record))
            While _Index < _Pairs.Count AndAlso Not IsMarker("ENDSEC") AndAlso Not IsMarker("EOF")
                reader(NextRecord())
            End While
            If IsMarker("ENDSEC") Then _Index += 1
        End Sub

#Region "Tables"
        Private Sub ReadTableRecord(record As Record)
            Dim Name As String = record.Text(2, "")
            If Name = "" Then Return
            Select Case record.Type
                Case "LTYPE"
                    Dim Existing As DxfLineType = _Model.LineTypes(Name)
                    If Existing IsNot Nothing Then _Model.LineTypes.Remove(Existing)
                    Dim Elements As Double() = record.All(49).Select(Function(v) Double.Parse(v.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)).ToArray()
                    _Model.LineTypes.Add(New DxfLineType(Name, record.Text(3, ""), Elements))

                Case "LAYER"
                    Dim Layer As DxfLayer = LayerNamed(Name)
                    ' A negative colour number means the layer is off; flag 1 means frozen.
                    Dim ColorNumber As Integer = record.Int(62, 7)
                    Layer.Enabled = ColorNumber >= 0 AndAlso (record.Int(70, 0) And 1) = 0
                    ColorNumber = System.Math.Abs(ColorNumber)
                    If ColorNumber < 1 OrElse ColorNumber > 255 Then ColorNumber = 7
                    Layer.Color = If(record.Has(420), EntityColor.FromRgb24(record.Int(420, 0)), EntityColor.FromIndex(CShort(ColorNumber)))
                    Layer.LineTypeName = record.Text(6, DxfLineType.ContinuousName)

                Case "STYLE"
                    Dim Existing As DxfTextStyle = _Model.TextStyles(Name)
                    If Existing IsNot Nothing Then _Model.TextStyles.Remove(Existing)
                    _Model.TextStyles.Add(New DxfTextStyle(Name, record.Text(3, "")))
            End Select
        End Sub

        Private Function LayerNamed(name As String) As DxfLayer
            Dim Result As DxfLayer = _Model.Layers(name)
            If Result Is Nothing Then
                Result = New DxfLayer(name)
                _Model.Layers.Add(Result)
            End If
            Return Result
        End Function

        Private Function LineTypeNamed(name As String) As DxfLineType
            Dim Result As DxfLineType = _Model.LineTypes(name)
            If Result Is Nothing Then
                Result = New DxfLineType(name, "", New Double() {})
                _Model.LineTypes.Add(Result)
            End If
            Return Result
        End Function

        Private Function StyleNamed(name As String) As DxfTextStyle
            Dim Result As DxfTextStyle = _Model.TextStyles(name)
            If Result Is Nothing Then
                Result = New DxfTextStyle(name, name)
                _Model.TextStyles.Add(Result)
            End If
            Return Result
        End Function
#End Region

#Region "Entities"
        Private Shared Function ToRadians(degrees As Double) As Double
            Return degrees * System.Math.PI / 180
        End Function

        Private Sub ReadEntity(record As Record)
            Dim Entity As DxfEntity = Nothing
            ' LWPOLYLINE, INSERT, HATCH, SPLINE and all other entity types give no entity in this
            ' stub. WW.Cad reads each of them into its own entity class.
            Select Case record.Type
                Case "LINE"
                    Entity = New DxfLine(record.Point(10), record.Point(11))

                Case "CIRCLE"
                    Entity = New DxfCircle(New Point2D(0, 0), record.Number(40, 0)) With {.Center = record.Point(10)}

                Case "ARC"
                    Entity = New DxfArc(record.Point(10), record.Number(40, 0), ToRadians(record.Number(50, 0)), ToRadians(record.Number(51, 360)))

                Case "ELLIPSE"
                    Entity = New DxfEllipse(record.Point(10), record.Vector(11), record.Number(40, 1)) With {
                        .StartParameter = record.Number(41, 0), .EndParameter = record.Number(42, 2 * System.Math.PI)}

                Case "TEXT"
                    Dim Text As New DxfText(record.Text(1, ""), record.Point(10))
                    Text.AlignmentPoint2 = If(record.Has(11), record.Point(11), record.Point(10))
                    Text.HorizontalAlignment = CType(CShort(record.Int(72, 0)), TextHorizontalAlignment)
                    Text.Rotation = ToRadians(record.Number(50, 0))
                    Text.Height = record.Number(40, Text.Height)
                    Text.Style = StyleNamed(record.Text(7, DxfTextStyle.StandardName))
                    Entity = Text

                Case "MTEXT"
                    ' The text comes in pieces: every group 3, then group 1.
                    Dim MText As New DxfMText(String.Concat(record.All(3)) & record.Text(1, ""), record.Point(10))
                    MText.AttachmentPoint = CType(record.Int(71, 1), AttachmentPoint)
                    MText.Height = record.Number(40, MText.Height)
                    MText.Style = StyleNamed(record.Text(7, DxfTextStyle.StandardName))
                    ' The direction is group 11, else the rotation in degrees (group 50).
                    If record.Has(11) Then
                        MText.XAxis = record.Vector(11)
                    ElseIf record.Has(50) Then
                        Dim Angle As Double = ToRadians(record.Number(50, 0))
                        MText.XAxis = New Vector3D(System.Math.Cos(Angle), System.Math.Sin(Angle), 0)
                    End If
                    Entity = MText

                Case "POLYLINE"
                    Entity = ReadPolyline(record)
            End Select
            ' Paper-space entities (group 67 = 1) are not part of the drawing's model.
            If Entity Is Nothing OrElse record.Int(67, 0) = 1 Then Return

            Entity.Layer = LayerNamed(record.Text(8, DxfLayer.DefaultLayerName))
            Entity.LineType = LineTypeNamed(record.Text(6, DxfLineType.ByLayerName))
            If record.Has(420) Then
                Entity.Color = EntityColor.FromRgb24(record.Int(420, 0))
            ElseIf record.Has(62) Then
                Dim ColorNumber As Integer = System.Math.Abs(record.Int(62, EntityColor.ByLayerIndex))
                Entity.Color = EntityColor.FromIndex(CShort(If(ColorNumber > EntityColor.ByLayerIndex, EntityColor.ByLayerIndex, ColorNumber)))
            End If
            _Model.Entities.Add(Entity)
        End Sub

        ''' <summary>Reads the VERTEX records that follow a POLYLINE, up to its SEQEND. Only a 2D
        ''' polyline gives an entity (3D polylines and meshes are skipped), and spline frame
        ''' control points (vertex flag 16) are not part of its outline.</summary>
        Private Function ReadPolyline(record As Record) As DxfPolyline2D
            Dim Vertices As New List(Of Record)
            While _Index < _Pairs.Count AndAlso IsMarker("VERTEX")
                Vertices.Add(NextRecord())
            End While
            If IsMarker("SEQEND") Then NextRecord()

            Dim Flags As Integer = record.Int(70, 0)
            ' Flags 8, 16 and 64 mark 3D polylines, polygon meshes and polyface meshes. This stub
            ' drops them, while the library reads them as their own entity types.
            If (Flags And (8 Or 16 Or 64)) <> 0 Then Return Nothing
            Dim Polyline As New DxfPolyline2D
            Polyline.Closed = (Flags And 1) <> 0
            Polyline.DefaultStartWidth = record.Number(40, 0)
            Polyline.DefaultEndWidth = record.Number(41, 0)
            For Each CurrentVertex In Vertices
                If (CurrentVertex.Int(70, 0) And 16) <> 0 Then Continue For
                Polyline.Vertices.Add(New DxfVertex2D(CurrentVertex.Number(10, 0), CurrentVertex.Number(20, 0)))
            Next
            Return Polyline
        End Function
#End Region
    End Class

End Namespace
