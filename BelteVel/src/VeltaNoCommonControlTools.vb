' Shared WinForms helpers for rounded-rectangle paths, strict point-in-rectangle tests, rectangle
' conversion and normalising, text measuring and scaling, and dark-theme colour changes. Two
' shared caches are filled on first use and then reused: the text-scaling ratio and a Graphics
' taken from a hidden form. Every colour method rates a colour through GetColorBrightness.
' GetDarkModeColor can pass its result on to GetDarkModeTextColor. No call order is needed.
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.IO
Public Class VeltaNoCommonControlTools

    Private Shared _ReferenceGraphics As Graphics
    ''' <summary>
    ''' -1 means "not measured yet"; GetWindowsTextScalingRatio replaces it with the measured ratio
    ''' on the first successful call.
    ''' </summary>
    Private Shared _WindowsTextScalingRatio As Double = -1
    ''' <summary>
    ''' Hidden form kept only as a source for the shared measuring Graphics; it is created when the
    ''' class's shared fields are initialised.
    ''' </summary>
    Private Shared _TestFormForGraphics As New Form

    ''' <summary>
    ''' The radius is clamped to half the shorter side so opposite arcs cannot overlap, and a radius
    ''' of 0 gives a plain rectangle. Example: a 100x40 area with radius 30 gets MaxRadius 20, so
    ''' each corner is an arc in a 40x40 box.
    ''' </summary>
    Public Shared Function GetRoundedRectangleGraphicsPath(ByVal area As Rectangle, ByVal radius As Integer) As GraphicsPath
        ' To make sure the radius isn't too big for the box we'll check it
        ' Make the radius no bigger than half the width or height.
        Dim Path As New GraphicsPath
        Dim MaxRadius As Double

        If area.Width < area.Height Then
            MaxRadius = area.Width / 2
        Else
            MaxRadius = area.Height / 2
        End If

        If radius > MaxRadius Then
            ' CInt rounds halves to even, so a 41-wide area (MaxRadius 20.5) clamps the radius to
            ' 20.
            radius = CInt(MaxRadius)
        End If

        If radius = 0 Then
            Path.AddRectangle(area)
        Else
            ' Each arc has its own Try, so an arc that throws is skipped and the rest are still
            ' added. GraphicsPath joins consecutive arcs with straight lines, which form the top,
            ' right and bottom edges.
            Try
                Path.AddArc(area.Left, area.Top, radius * 2, radius * 2, 180, 90)            ' ptLeftCorner to ptTopLeft
            Catch ex As Exception

            End Try

            Try
                Path.AddArc(area.Right - radius * 2, area.Top, radius * 2, radius * 2, 270, 90)   ' ptTopLeft to ptTopRight
            Catch ex As Exception

            End Try
            Try
                Path.AddArc(area.Right - radius * 2, area.Bottom - radius * 2, radius * 2, radius * 2, 0, 90)    ' ptTopRight to ptRightCorner
            Catch ex As Exception

            End Try
            Try
                Path.AddArc(area.Left, area.Bottom - radius * 2, radius * 2, radius * 2, 90, 90)    ' ptRightCorner to ptBottomRight
            Catch ex As Exception

            End Try

            ' Adds the closing left edge from the last arc back to the first.
            Path.CloseFigure()
        End If

        Return Path
    End Function

    ''' <summary>
    ''' Uses strict comparisons, so a point on any edge counts as outside. With Left 10 and Right
    ''' 20, X=10 fails and X=15 passes.
    ''' </summary>
    Public Shared Function HitTest(ByVal MousePosition As Point, ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer) As Boolean
        If MousePosition.X > Left And MousePosition.X < Right And
            MousePosition.Y > Top And MousePosition.Y < Bottom Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rectangle.Right and Bottom are X+Width and Y+Height, so a 10x10 area at the origin accepts
    ''' only 1 to 9 on each axis.
    ''' </summary>
    Public Shared Function HitTest(ByVal MousePosition As Point, ByVal GridArea As Rectangle) As Boolean
        If HitTest(MousePosition, GridArea.Left, GridArea.Top, GridArea.Right, GridArea.Bottom) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' CInt rounds each field on its own, halves to even, so X 2.5 becomes 2 and Width 3.5 becomes
    ''' 4.
    ''' </summary>
    Public Shared Function GetRectangleFromRectangleF(ByVal SourceRectangleF As RectangleF) As Rectangle
        Return New Rectangle With {
            .X = CInt(SourceRectangleF.X),
            .Y = CInt(SourceRectangleF.Y),
            .Width = CInt(SourceRectangleF.Width),
            .Height = CInt(SourceRectangleF.Height)
        }
    End Function

    ''' <summary>
    ''' Turns a rectangle with a negative width or height into the same area with positive sizes.
    ''' Example: X 50, Width -30 gives X 20, Width 30.
    ''' </summary>
    Public Shared Function GetNormalisedRectangle(ByVal SourceRectangle As Rectangle) As Rectangle
        Dim Result As New Rectangle
        If SourceRectangle.Width < 0 Then
            Result.X = SourceRectangle.X + SourceRectangle.Width
            Result.Width = -SourceRectangle.Width
        Else
            Result.X = SourceRectangle.X
            Result.Width = SourceRectangle.Width
        End If

        If SourceRectangle.Height < 0 Then
            Result.Y = SourceRectangle.Y + SourceRectangle.Height
            Result.Height = -SourceRectangle.Height
        Else
            Result.Y = SourceRectangle.Y
            Result.Height = SourceRectangle.Height
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Divides by the scaling ratio to undo system text scaling. With a ratio of 1.25, a base size
    ''' of 10 becomes 8.
    ''' </summary>
    Public Shared Function GetRescaledFontSize(ByVal BaseSize As Single) As Single
        Return CSng(BaseSize / GetWindowsTextScalingRatio())
    End Function

    Public Shared Function GetWindowsTextScalingRatio() As Double
        Try
            ' Measures a fixed sentence in Arial 10 and divides its pixel width by 303. A
            ' 379-pixel result gives about 1.25. On any exception, 1 is returned and nothing is
            ' cached, so the next call measures again.
            If _WindowsTextScalingRatio < 0 Then
                Dim TestFont As New Font("Arial", 10)
                _WindowsTextScalingRatio = TextRenderer.MeasureText("THIS IS A TEST TO EVALUATE TEXT SCALING", TestFont).Width / 303
            End If

            Return _WindowsTextScalingRatio
        Catch ex As Exception
            Return 1
        End Try
    End Function

    Public Shared Function GetFormControlBarHeight(ByVal CurrentForm As Form) As Integer
        ' The gap between the client area's screen top and the form's outer top is the height of
        ' the title bar plus the top border, in pixels.
        Return CurrentForm.RectangleToScreen(CurrentForm.ClientRectangle).Top - CurrentForm.Top
    End Function

    Public Shared Function MeasureText(ByVal InputText As String, ByVal ReferenceFont As Font) As Size
        ' The shared Graphics is created on the first call and reused after that. SizeF.ToSize
        ' truncates, so 20.9 becomes 20.
        If _ReferenceGraphics Is Nothing Then
            _ReferenceGraphics = _TestFormForGraphics.CreateGraphics
        End If

        Return _ReferenceGraphics.MeasureString(InputText, ReferenceFont).ToSize
    End Function

    ''' <summary>
    ''' Colours with brightness 0.5 or less come back unchanged. Brighter ones have R, G and B
    ''' halved and keep their alpha, so (200,100,50) becomes (100,50,25).
    ''' </summary>
    Public Shared Function GetDarkModeColorForFillColor(ByVal SourceColor As Color) As Color
        Dim MaxFillColorBrightness As Single = 0.5
        Dim SourceColorBrightness As Single = GetColorBrightness(SourceColor)
        If SourceColorBrightness <= MaxFillColorBrightness Then
            Return SourceColor
        Else
            Dim Alpha As Integer = SourceColor.A
            Dim r As Integer = SourceColor.R
            Dim g As Integer = SourceColor.G
            Dim b As Integer = SourceColor.B
            Dim Scale As Double = 2

            Return Color.FromArgb(Alpha, CInt(r / Scale), CInt(g / Scale), CInt(b / Scale))
        End If
    End Function

    ''' <summary>
    ''' The brightness limit is 0.9 for icons and 0.8 otherwise. Colours at or above it are kept, or
    ''' lightened for text. Darker colours are scaled so their brightest channel reaches the limit.
    ''' Example with limit 0.8: (40,80,20) has brightness 80/255, so the ratio is 2.55 and the
    ''' result is (102,204,51).
    ''' </summary>
    Public Shared Function GetDarkModeColor(ByVal SourceColor As Color, Optional ForIcons As Boolean = False, Optional ForText As Boolean = False) As Color
        Dim MaxBrightness As Single
        Select Case ForIcons
            Case True
                MaxBrightness = 0.9
            Case Else
                MaxBrightness = 0.8
        End Select

        Dim SourceColorBrightness As Single = GetColorBrightness(SourceColor)
        If SourceColorBrightness >= MaxBrightness Then
            If ForText Then
                Return GetDarkModeTextColor(SourceColor)
            Else
                Return SourceColor
            End If
        Else
            Dim Alpha As Integer = SourceColor.A
            Dim r As Integer = SourceColor.R
            Dim g As Integer = SourceColor.G
            Dim b As Integer = SourceColor.B

            ' All channels are 0 here, and scaling would leave black, so a fixed grey of 190 is
            ' used with the original alpha.
            If SourceColorBrightness = 0 Then
                Return Color.FromArgb(Alpha, 190, 190, 190)
            Else
                Dim RatioToMax As Double
                Try
                    RatioToMax = MaxBrightness / SourceColorBrightness
                Catch ex As Exception
                    RatioToMax = 0.5
                End Try

                Dim NewR As Integer = CInt(r * RatioToMax)
                ' The caps keep each channel inside 0-255, which Color.FromArgb requires or it
                ' throws.
                If NewR > 255 Then NewR = 255
                Dim NewG As Integer = CInt(g * RatioToMax)
                If NewG > 255 Then NewG = 255
                Dim NewB As Integer = CInt(b * RatioToMax)
                If NewB > 255 Then NewB = 255
                Dim NewColor As Color
                NewColor = Color.FromArgb(Alpha, NewR, NewG, NewB)
                If ForText Then
                    Return GetDarkModeTextColor(NewColor)
                Else
                    Return NewColor
                End If

            End If
        End If
    End Function


    ''' <summary>
    ''' Moves each channel two thirds of the way toward 255. Example: 90 becomes CInt(110)+90 = 200,
    ''' and 0 becomes 170.
    ''' </summary>
    Private Shared Function GetDarkModeTextColor(ByVal SourceColor As Color) As Color
        Dim Alpha As Integer = SourceColor.A
        Dim r As Integer = SourceColor.R
        Dim g As Integer = SourceColor.G
        Dim b As Integer = SourceColor.B

        Dim NewR As Integer = CInt(2 * (255 - r) / 3) + r
        If NewR > 255 Then NewR = 255
        Dim NewG As Integer = CInt(2 * (255 - g) / 3) + g
        If NewG > 255 Then NewG = 255
        Dim NewB As Integer = CInt(2 * (255 - b) / 3) + b
        If NewB > 255 Then NewB = 255

        Return Color.FromArgb(Alpha, NewR, NewG, NewB)
    End Function

    ''' <summary>
    ''' Brightness is the largest of R, G and B divided by 255, from 0 to 1, and alpha is ignored.
    ''' Example: (40,80,20) gives 80/255 ≈ 0.31.
    ''' </summary>
    Private Shared Function GetColorBrightness(ByVal SourceColor As Color) As Single
        Dim Result As Single = 0
        If SourceColor.R > Result Then Result = SourceColor.R
        If SourceColor.G > Result Then Result = SourceColor.G
        If SourceColor.B > Result Then Result = SourceColor.B
        Return Result / 255
    End Function

End Class
