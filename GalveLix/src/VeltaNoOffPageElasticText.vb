' Draws a status label, "Linking:" or "Pasting format from:" followed by a value, as filled text
' glyphs at a display point. Draw picks the prefix from the display's current idle function.
' GetGraphicsPath turns the string into a vertically flipped path, and GetScaledAndTranslatedPath
' moves it into place before filling it with the translucent grey brush.
Imports System.Drawing.Drawing2D

Public Class VeltaNoOffPageElasticText

#Region "Private Zone"

    Private _Font As New Font("Arial", 14)
    Private _Brush As New SolidBrush(Color.FromArgb(200, 78, 78, 78))
    Private _ParentGraphicalDisplay As VeltaNoGraphicalDisplay

    ''' <summary>
    ''' Each read builds a new StringFormat, so the caller must dispose it, as GetGraphicsPath does
    ''' with Using.
    ''' </summary>
    Private ReadOnly Property StringFormat As StringFormat
        Get
            StringFormat = New StringFormat
            With StringFormat
                .Alignment = StringAlignment.Near
            End With
        End Get
    End Property

#End Region

    Public Sub New(ByVal ParentGraphicalDisplay As VeltaNoGraphicalDisplay)
        _ParentGraphicalDisplay = ParentGraphicalDisplay
    End Sub

    Public ReadOnly Property Font As Font
        Get
            Font = _Font
        End Get
    End Property

    Public ReadOnly Property Brush As SolidBrush
        Get
            Brush = _Brush
        End Get
    End Property

    Private ReadOnly Property ParentGraphicalDisplay As VeltaNoGraphicalDisplay
        Get
            ParentGraphicalDisplay = _ParentGraphicalDisplay
        End Get
    End Property

    Public Sub Draw(ByVal GraphicalDisplayGraphics As Graphics, ByVal Value As String, ByVal Position As Point)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim GP As GraphicsPath
        If ParentGraphicalDisplay.CurrentIdleFunction = "FormatPainter" Then
            GP = GetGraphicsPath("  Pasting format from:" + Value)
        Else
            GP = GetGraphicsPath("  Linking:" + Value)
        End If
        ' GetScaledAndTranslatedPath transforms GP in place and returns it, so DisplayedGp and GP
        ' are one object and this Dispose frees both.
        Dim DisplayedGp = GetScaledAndTranslatedPath(GP, 1, 1, 0, Position, Nothing)
        GraphicalDisplayGraphics.FillPath(Brush, DisplayedGp)
        DisplayedGp.Dispose()
    End Sub

    Protected Function GetGraphicsPath(ByVal Value As String) As GraphicsPath
        Dim GP As New GraphicsPath
        Dim P As Point
        Dim InsertionPoint As Point
        Using SF As StringFormat = StringFormat
            GP.AddString(Value, Font.FontFamily, FontStyle.Regular, Font.Size, P, SF)
        End Using
        ' Matrix (1,0,0,-1,0,H) maps y to H - y, mirroring the glyphs vertically; e.g. with bounds
        ' height 20, y 0 goes to 20 and y 20 to 0.
        Dim Identity = New Matrix(1, 0, 0, -1, 0, GP.GetBounds.Height)
        GP.Transform(Identity)
        Identity.Dispose()
        Return GP
    End Function

    ''' <summary>
    ''' Rotates, scales, then translates SourceGraphicsPath itself and returns it. Rotation and
    ''' scale act about the origin, so they come before the move. The offset (Position + MouseDelta)
    ''' * CurrentPositionningScale is not multiplied by CurrentGraphicsScale; e.g. Position (50,20),
    ''' MouseDelta (5,0) and positioning scale 2 give (110,40).
    ''' </summary>
    Public Overridable Function GetScaledAndTranslatedPath(ByVal SourceGraphicsPath As GraphicsPath, ByVal CurrentGraphicsScale As Single, CurrentPositionningScale As Single, Angle As Integer, ByVal Position As Point, Optional ByVal MouseDelta As Point = Nothing) As GraphicsPath
        If MouseDelta = Nothing Then MouseDelta = New Point(0, 0)
        Dim TransformedGraphicsPath = SourceGraphicsPath
        Dim RotationMatrix As New Matrix
        RotationMatrix.Rotate(Angle)
        TransformedGraphicsPath.Transform(RotationMatrix)
        RotationMatrix.Dispose()
        Dim ScaleMatrix As New Matrix
        ScaleMatrix.Scale(CurrentGraphicsScale, CurrentGraphicsScale)
        TransformedGraphicsPath.Transform(ScaleMatrix)

        Dim TranslationX = (Position.X + MouseDelta.X) * CurrentPositionningScale
        Dim TranslationY = (Position.Y + MouseDelta.Y) * CurrentPositionningScale
        Dim TranslationMatrix As New Matrix
        TranslationMatrix.Translate(TranslationX, TranslationY)
        TransformedGraphicsPath.Transform(TranslationMatrix)
        TranslationMatrix.Dispose()

        ScaleMatrix.Dispose()
        Return TransformedGraphicsPath
    End Function

End Class
