' Stand-in for EntityColor of WW.Cad.Model.Entities in the commercial DWG/DXF library WW.Cad.dll:
' a DXF colour, either an AutoCAD Color Index (ACI) with ByLayer (256) and ByBlock (0), or a true
' colour. Rgb gives the colour as an ARGB integer (alpha FF), from the standard ACI palette for
' indexed colours.

Namespace WW.Cad.Model.Entities

    Public NotInheritable Class EntityColor
        Friend Const ByBlockIndex As Short = 0
        Friend Const ByLayerIndex As Short = 256
        Private Const TrueColorIndex As Short = -1

        Private ReadOnly _ColorIndex As Short
        Private ReadOnly _Rgb As Integer

        Private Sub New(colorIndex As Short, rgb As Integer)
            _ColorIndex = colorIndex
            _Rgb = rgb And &HFFFFFF
        End Sub

        Friend Shared ReadOnly ByLayer As New EntityColor(ByLayerIndex, 0)
        Friend Shared ReadOnly ByBlock As New EntityColor(ByBlockIndex, 0)

        Public Shared Function CreateFromRgb(r As Byte, g As Byte, b As Byte) As EntityColor
            Return New EntityColor(TrueColorIndex, (CInt(r) << 16) Or (CInt(g) << 8) Or b)
        End Function

        ''' <summary>An indexed colour: 0 ByBlock, 1 to 255 the ACI palette, 256 ByLayer.</summary>
        Friend Shared Function FromIndex(colorIndex As Short) As EntityColor
            If colorIndex = ByLayerIndex Then Return ByLayer
            If colorIndex = ByBlockIndex Then Return ByBlock
            Return New EntityColor(colorIndex, PaletteRgb(colorIndex))
        End Function

        ''' <summary>A true colour from a 24-bit RGB value (DXF group 420).</summary>
        Friend Shared Function FromRgb24(rgb As Integer) As EntityColor
            Return New EntityColor(TrueColorIndex, rgb)
        End Function

        ''' <summary>The ACI number: 0 ByBlock, 1 to 255, 256 ByLayer; -1 for a true colour.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                Return _ColorIndex
            End Get
        End Property

        Friend ReadOnly Property IsTrueColor As Boolean
            Get
                Return _ColorIndex = TrueColorIndex
            End Get
        End Property

        ''' <summary>The colour as ARGB with alpha FF. ByLayer and ByBlock give white (index 7).</summary>
        Public ReadOnly Property Rgb As Integer
            Get
                If _ColorIndex = ByLayerIndex OrElse _ColorIndex = ByBlockIndex Then Return &HFF000000 Or PaletteRgb(7)
                Return &HFF000000 Or _Rgb
            End Get
        End Property

        ''' <summary>The 24-bit RGB value without alpha.</summary>
        Friend ReadOnly Property Rgb24 As Integer
            Get
                Return Rgb And &HFFFFFF
            End Get
        End Property

        ''' <summary>The palette index whose colour is nearest, for readers that ignore true colour.</summary>
        Friend Function NearestIndex() As Short
            If Not IsTrueColor Then Return _ColorIndex
            Dim Best As Short = 7
            Dim BestDistance As Integer = Integer.MaxValue
            For Index As Short = 1 To 255
                Dim Candidate As Integer = PaletteRgb(Index)
                Dim dr As Integer = ((Candidate >> 16) And &HFF) - ((_Rgb >> 16) And &HFF)
                Dim dg As Integer = ((Candidate >> 8) And &HFF) - ((_Rgb >> 8) And &HFF)
                Dim db As Integer = (Candidate And &HFF) - (_Rgb And &HFF)
                Dim Distance As Integer = dr * dr + dg * dg + db * db
                If Distance < BestDistance Then
                    Best = Index
                    BestDistance = Distance
                End If
            Next
            Return Best
        End Function

        ''' <summary>The 24-bit RGB value of an ACI index (1 to 255) in the standard palette: 1-9 are
        ''' named colours, 10-249 run through 24 hues in 15° steps with five shades each, full and
        ''' half saturated, and 250-255 are greys.</summary>
        Private Shared Function PaletteRgb(colorIndex As Integer) As Integer
            Select Case colorIndex
                Case 1 : Return &HFF0000
                Case 2 : Return &HFFFF00
                Case 3 : Return &HFF00
                Case 4 : Return &HFFFF
                Case 5 : Return &HFF
                Case 6 : Return &HFF00FF
                Case 8 : Return &H808080
                Case 9 : Return &HC0C0C0
                Case 10 To 249
                    Dim Hue As Double = ((colorIndex - 10) \ 10) * 15 / 60.0
                    Dim Shade As Integer = colorIndex Mod 10
                    Dim Value As Double = New Integer() {255, 204, 153, 127, 76}(Shade \ 2)
                    Dim Sector As Integer = CInt(System.Math.Floor(Hue))
                    Dim f As Double = Hue - Sector
                    Dim Channels As Double()
                    Select Case Sector
                        Case 0 : Channels = {1, f, 0}
                        Case 1 : Channels = {1 - f, 1, 0}
                        Case 2 : Channels = {0, 1, f}
                        Case 3 : Channels = {0, 1 - f, 1}
                        Case 4 : Channels = {f, 0, 1}
                        Case Else : Channels = {1, 0, 1 - f}
                    End Select
                    Dim Result As Integer = 0
                    For Each Channel In Channels
                        If Shade Mod 2 = 1 Then Channel = 0.5 + Channel / 2
                        Result = (Result << 8) Or CInt(System.Math.Floor(Channel * Value))
                    Next
                    Return Result
                Case 250 To 255
                    Dim Grey As Integer = New Integer() {&H33, &H50, &H69, &H82, &HBE, &HFF}(colorIndex - 250)
                    Return (Grey << 16) Or (Grey << 8) Or Grey
                Case Else
                    Return &HFFFFFF
            End Select
        End Function
    End Class

End Namespace
