
''' <summary>
''' Shared helpers for custom-drawn controls, covering geometry (rounded-rectangle paths, hit tests,
''' rectangle conversion and normalisation), text measurement and scaling, and dark-mode recoloring
''' of colors and bitmaps. Two caches fill lazily on first use: the text scaling ratio, and a
''' Graphics object taken from a hidden form that text measurement reuses. Dark-mode recoloring
''' rates a color by its brightest channel, and GetDarkModeIcon applies GetDarkModeColor to every
''' pixel. Text colors take an extra step towards white. No call order is required.
''' </summary>
Public Class VeltaNoCommonControlTools

    Private Shared _ReferenceGraphics As Graphics
    ''' <summary>
    ''' A value of -1 means not yet measured, and GetWindowsTextScalingRatio only measures while the
    ''' value is below zero.
    ''' </summary>
    Private Shared _WindowsTextScalingRatio As Double = -1
    ''' <summary>
    ''' Created when the class is first used, and only used as a source for the shared Graphics in
    ''' MeasureText.
    ''' </summary>
    Private Shared _TestFormForGraphics As New Form

    ''' <summary>
    ''' The radius is clamped to half the smaller side so opposite corner arcs cannot overlap, e.g.
    ''' a 40x20 area with radius 15 gives minSize 10, radius 10 and 20x20 arcs. Assigning the Double
    ''' minSize back to the Integer radius rounds it, so 6.5 becomes 6 and 7.5 becomes 8.
    ''' </summary>
    Public Shared Function GetRoundedRectangleGraphicsPath(area As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New System.Drawing.Drawing2D.GraphicsPath
        Dim minSize As Double
        If area.Width < area.Height Then
            minSize = area.Width / 2
        Else
            minSize = area.Height / 2
        End If
        If radius > minSize Then radius = minSize
        If radius = 0 Then
            'There is no need to create rounded corners, just provide a square
            path.AddRectangle(area)
            Return path
        Else
            'Draw rounded corners
            Try
                ' Arcs run clockwise from top-left (180°), top-right (270°), bottom-right (0°) to
                ' bottom-left (90°). Each sits in its own Try, so a failing arc is skipped and the
                ' others are still added.
                path.AddArc(area.Left, area.Top, radius * 2, radius * 2, 180, 90)
            Catch ex As Exception
            End Try
            Try
                path.AddArc(area.Right - (radius * 2), area.Top, radius * 2, radius * 2, 270, 90)
            Catch ex As Exception
            End Try
            Try
                path.AddArc(area.Right - (radius * 2), area.Bottom - (radius * 2), radius * 2, radius * 2, 0, 90)
            Catch ex As Exception
            End Try
            Try
                path.AddArc(area.Left, area.Bottom - (radius * 2), radius * 2, radius * 2, 90, 90)
            Catch ex As Exception
            End Try
        End If
        ' Closing the figure draws the last straight edge back to the first arc. The other three
        ' edges come from the path joining consecutive arcs.
        path.CloseFigure()
        Return path
    End Function

    Public Shared Function HitTest(MousePosition As Point, GridItem As IVeltaNoTreeViewItem) As Boolean
        ' Delegates to the Rectangle overload using the item's SelectableArea.
        If HitTest(MousePosition, GridItem.SelectableArea) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function HitTest(MousePosition As Point, Left As Integer, Top As Integer, Right As Integer, Bottom As Integer) As Boolean
        ' All comparisons are strict, so points exactly on an edge are misses, e.g. with Left 0
        ' and Right 10, only X from 1 to 9 hits.
        If MousePosition.X > Left And MousePosition.X < Right And MousePosition.Y > Top And MousePosition.Y < Bottom Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function HitTest(MousePosition As Point, GridArea As Rectangle) As Boolean
        ' Rectangle.Right and Bottom are X+Width and Y+Height, so a 10-wide rectangle at X 0
        ' accepts X from 1 to 9.
        If HitTest(MousePosition, GridArea.Left, GridArea.Top, GridArea.Right, GridArea.Bottom) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function GetRectangleFromRectangleF(SourceRectangleF As RectangleF) As Rectangle
        ' Each Single field is converted to Integer on its own by rounding to nearest, not
        ' truncation, so X 2.6 becomes 3.
        Return New Rectangle With {.X = SourceRectangleF.X, .Y = SourceRectangleF.Y, .Width = SourceRectangleF.Width, .Height = SourceRectangleF.Height}
    End Function

    ''' <summary>
    ''' Turns negative sizes into positive ones over the same area, e.g. X 10 with Width -4 becomes
    ''' X 6 with Width 4. Positive and zero sizes are copied unchanged.
    ''' </summary>
    Public Shared Function GetNormalisedRectangle(SourceRectangle As Rectangle) As Rectangle
        Dim tmpRectangle As New Rectangle
        Select Case SourceRectangle.Width < 0
            Case True
                tmpRectangle.X = SourceRectangle.X + SourceRectangle.Width
                tmpRectangle.Width = -SourceRectangle.Width
            Case Else
                tmpRectangle.X = SourceRectangle.X
                tmpRectangle.Width = SourceRectangle.Width
        End Select
        Select Case SourceRectangle.Height < 0
            Case True
                tmpRectangle.Y = SourceRectangle.Y + SourceRectangle.Height
                tmpRectangle.Height = -SourceRectangle.Height
            Case Else
                tmpRectangle.Y = SourceRectangle.Y
                tmpRectangle.Height = SourceRectangle.Height
        End Select
        Return tmpRectangle
    End Function

    Public Shared Function GetRescaledFontSize(BaseSize As Single) As Single
        ' Divides by the measured ratio to cancel system text scaling, e.g. BaseSize 10 at ratio
        ' 1.25 gives 8.
        Return BaseSize / GetWindowsTextScalingRatio()
    End Function

    Public Shared Function GetWindowsTextScalingRatio() As Double
        Try
            If _WindowsTextScalingRatio < 0 Then
                Dim tmpFont As New Font("Arial", 10)
                ' The measured width of a fixed sentence in 10pt Arial is divided by the reference
                ' width 303 to get the ratio.
                _WindowsTextScalingRatio = TextRenderer.MeasureText("THIS IS A TEST TO EVALUATE TEXT SCALING", tmpFont).Width / 303
            End If
            Return _WindowsTextScalingRatio
        Catch ex As Exception
            ' The fallback 1 is not cached, so a later call measures again.
            Return 1
        End Try
    End Function

    Public Shared Function GetFormControlBarHeight(CurrentForm As Form) As Integer
        ' Gives the title bar plus the top border height: the screen top of the client area minus
        ' the form's outer top.
        Return CurrentForm.RectangleToScreen(CurrentForm.ClientRectangle).Top - CurrentForm.Top
    End Function

    Public Shared Function MeasureText(InputText As String, ReferenceFont As Font) As Size
        If _ReferenceGraphics Is Nothing Then
            _ReferenceGraphics = _TestFormForGraphics.CreateGraphics
        End If
        ' MeasureString returns a SizeF, and ToSize truncates it to whole pixels.
        Return _ReferenceGraphics.MeasureString(InputText, ReferenceFont).ToSize
    End Function

    Public Shared Function GetDarkModeColorForFillColor(SourceColor As Color) As Color
        Dim LimitBrightness As Single = 0.5
        Dim tmpColorBrightness As Single
        Dim tmpA As Integer
        Dim tmpR As Integer
        Dim tmpG As Integer
        Dim tmpB As Integer
        Dim tmpNewColor As Color
        tmpColorBrightness = GetColorBrightness(SourceColor)
        ' Brightness above 0.5 halves every channel and keeps alpha, e.g. (200,100,50) at
        ' brightness 0.78 becomes (100,50,25).
        If tmpColorBrightness <= LimitBrightness Then
            'Already dark enough, keep color
            Return SourceColor
        Else
            tmpA = SourceColor.A
            tmpR = SourceColor.R
            tmpG = SourceColor.G
            tmpB = SourceColor.B
            Dim tmpDivisor As Double = 2
            Dim tmpNewR As Integer = tmpR / tmpDivisor
            Dim tmpNewG As Integer = tmpG / tmpDivisor
            Dim tmpNewB As Integer = tmpB / tmpDivisor
            tmpNewColor = Color.FromArgb(tmpA, tmpNewR, tmpNewG, tmpNewB)
            Return tmpNewColor
        End If
    End Function

    Public Shared Function GetDarkModeColor(SourceColor As Color, Optional ForIcons As Boolean = False, Optional ForText As Boolean = False) As Color
        'Determine the brightness limit
        Dim LimitBrightness As Single
        Select Case ForIcons
            Case True
                LimitBrightness = 0.9
            Case Else
                LimitBrightness = 0.8
        End Select

        Dim tmpColorBrightness As Single
        Dim tmpA As Integer
        Dim tmpR As Integer
        Dim tmpG As Integer
        Dim tmpB As Integer
        Dim tmpNewColor As Color
        tmpColorBrightness = GetColorBrightness(SourceColor)
        ' Icons use the higher limit 0.9, so more icon colors get lifted than plain colors at 0.8.
        If tmpColorBrightness >= LimitBrightness Then
            'Already bright enough, keep color
            If ForText = True Then
                Return GetDarkModeTextColor(SourceColor)
            Else
                Return SourceColor
            End If
        Else
            tmpA = SourceColor.A
            tmpR = SourceColor.R
            tmpG = SourceColor.G
            tmpB = SourceColor.B
            ' Pure black would need an unbounded scale factor, so it maps straight to a fixed
            ' grey.
            If tmpColorBrightness = 0 Then
                Return Color.FromArgb(tmpA, 190, 190, 190)
            Else
                Dim tmpDivisor As Double
                Try
                    ' Scaling every channel by limit/brightness lifts the brightest channel to the
                    ' limit, e.g. (51,25,0) at brightness 0.2 with limit 0.8 gives divisor 4 and
                    ' (204,100,0). The clamps below guard against rounding past 255.
                    tmpDivisor = LimitBrightness / tmpColorBrightness
                Catch ex As Exception
                    tmpDivisor = 0.5
                End Try
                Dim tmpNewR As Integer = tmpR * tmpDivisor
                If tmpNewR > 255 Then tmpNewR = 255
                Dim tmpNewG As Integer = tmpG * tmpDivisor
                If tmpNewG > 255 Then tmpNewG = 255
                Dim tmpNewB As Integer = tmpB * tmpDivisor
                If tmpNewB > 255 Then tmpNewB = 255
                tmpNewColor = Color.FromArgb(tmpA, tmpNewR, tmpNewG, tmpNewB)
                If ForText = True Then
                    Return GetDarkModeTextColor(tmpNewColor)
                Else
                    Return tmpNewColor
                End If
            End If
        End If
    End Function

    Private Shared Function GetDarkModeTextColor(SourceColor As Color) As Color
        Dim tmpA As Integer
        Dim tmpR As Integer
        Dim tmpG As Integer
        Dim tmpB As Integer
        tmpA = SourceColor.A
        tmpR = SourceColor.R
        tmpG = SourceColor.G
        tmpB = SourceColor.B
        'Move two-thirds of the way towards white
        Dim tmpNewR As Integer = CInt(2 * (255 - tmpR) / 3) + tmpR
        If tmpNewR > 255 Then tmpNewR = 255
        Dim tmpNewG As Integer = CInt(2 * (255 - tmpG) / 3) + tmpG
        If tmpNewG > 255 Then tmpNewG = 255
        Dim tmpNewB As Integer = CInt(2 * (255 - tmpB) / 3) + tmpB
        If tmpNewB > 255 Then tmpNewB = 255
        Return Color.FromArgb(tmpA, tmpNewR, tmpNewG, tmpNewB)
    End Function

    Private Shared Function GetColorBrightness(SourceColor As Color) As Single
        Dim MaxVal As Single = 0
        If SourceColor.R > MaxVal Then MaxVal = SourceColor.R
        If SourceColor.G > MaxVal Then MaxVal = SourceColor.G
        If SourceColor.B > MaxVal Then MaxVal = SourceColor.B
        ' Brightness is the largest of R, G and B scaled to the range 0 to 1, and alpha is
        ' ignored.
        Return MaxVal / 255
    End Function

    Public Shared Function GetDarkModeIcon(SourceImage As Bitmap) As Bitmap
        Dim ImageBounds As New RectangleF
        Dim DarkModeBmp As Bitmap
        ' A missing image returns Nothing before any cloning.
        If SourceImage Is Nothing Then Return Nothing
        ImageBounds.Width = SourceImage.Width
        ImageBounds.Height = SourceImage.Height
        ' Cloning into 32bpp ARGB leaves the source untouched and gives the per-pixel loop a known
        ' pixel format.
        DarkModeBmp = SourceImage.Clone(ImageBounds, Imaging.PixelFormat.Format32bppArgb)
        ' Any error in the pixel loop is swallowed, and the clone is returned as converted so far.
        Try
            Using fastpix As New FastPix(DarkModeBmp, False)
                For i As Integer = 0 To DarkModeBmp.Width - 1
                    For j As Integer = 0 To DarkModeBmp.Height - 1

                        Dim tmpPixelColor As Color = fastpix.GetPixel(i, j)
                        Dim tmpNewPixelColor As Color = GetDarkModeColor(tmpPixelColor, True)

                        fastpix.SetPixel(i, j, tmpNewPixelColor)
                    Next
                Next
            End Using
        Catch ex As Exception

        End Try
        Return DarkModeBmp
    End Function

    ''' <summary>
    ''' Replaces the color with a grey whose level is 255 times one minus the brightness, so hue is
    ''' discarded, e.g. brightness 0.2 gives grey 204. Alpha is kept.
    ''' </summary>
    Private Shared Function GetDarkModeIconPixelColor(SourceColor As Color) As Color
        Dim tmpPixelBrightness As Single = GetColorBrightness(SourceColor)
        Dim tmpAdjustment As Single = 1 - tmpPixelBrightness
        Dim tmpA As Integer = SourceColor.A
        Dim tmpR As Integer = SourceColor.R
        Dim tmpG As Integer = SourceColor.G
        Dim tmpB As Integer = SourceColor.B
        Dim tmpNewR As Integer = 255 * tmpAdjustment
        If tmpNewR > 255 Then tmpNewR = 255
        If tmpNewR < 0 Then tmpNewR = 0
        Dim tmpNewG As Integer = 255 * tmpAdjustment
        If tmpNewG > 255 Then tmpNewG = 255
        If tmpNewG < 0 Then tmpNewG = 0
        Dim tmpNewB As Integer = 255 * tmpAdjustment
        If tmpNewB > 255 Then tmpNewB = 255
        If tmpNewB < 0 Then tmpNewB = 0
        Return Color.FromArgb(tmpA, tmpNewR, tmpNewG, tmpNewB)
    End Function

End Class
