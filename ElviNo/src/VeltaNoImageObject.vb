' Shows a raster image file as a drawing object sized to its rectangle. The image path is stored
' as a class property relative to the environment's images folder. The image is loaded lazily into
' a cache, flipped to match the stored flip flags, and scaled down to the displayed area. Drawing,
' selection, hover and hit testing all scale and translate the same drawing path to place the
' image. The flip flags, the image cache and the highlight brush are cleared through the reset and
' cached-property overrides, so the next access rebuilds them. Export and packaging resolve the
' relative path against an images folder.
Imports WW.Cad.Drawing
Imports WW.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports WW.Cad.Base
Imports WW.Cad.Drawing.GDI
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Windows.Forms

''' <summary>
''' Rectangle object whose body is a bitmap. The rectangle geometry, pen, outline and children come
''' from the base class; this class adds the image, its flip state and its hover fill.
''' </summary>
Public Class VeltaNoImageObject
    Inherits VeltaNoRectangleObject
    '**********************************************
    '** CONSTRUCTOR / DESTRUCTOR
    '**********************************************
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        ' Builds an empty instance with no image path, leaving all state to the base constructor
        ' for the given creation flag.
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Interactive creation constructor. Position and Point1 give the rectangle corners handed to
    ''' the base, with a plain line style and no explicit pen.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal Position As Point, ByVal Point1 As Point, _
                   Optional ByVal ClassName As String = "Image object", _
                   Optional ByVal FilePath As String = "", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, Position, Point1, ClassName, Nothing, VeltaNoDrawingObject.LineStyles.Plain, -1, IsSystem, [ReadOnly], True)

        ' With no path given, the user picks a file starting in the images folder. Cancelling
        ' yields an empty string, which is caught just below.
        If FilePath = "" Then FilePath = Session.ActiveUI.ShowOpenFileDialog(Environment.ImagesPath, "", "")
        ' The setter may copy the file into the environment and store a shortened path, so
        ' ImagePath is re-read here rather than trusting FilePath.
        ImagePath = FilePath
        ' An empty path after the setter means nothing was picked or the copy into the environment
        ' failed. The object is then flagged as not created and the parent is not told about it.
        If ImagePath = "" Then
            Me._CreationError = True
        Else
            ' A derived class passes FromDerivedClass so it can raise the child-added event itself
            ' once its own setup is done, and the parent sees the child only once.
            If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Lighter constructor used while the object is still being placed. The path is set only when
    ''' non-empty, and the object stays in creation mode until ResetInCreation.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal ImagePath As String = "")
        MyBase.New(Parent, "Image object")
        If ImagePath <> "" Then Me.ImagePath = ImagePath
        ' While InCreation is true, Draw skips the image and ObjectImage skips resizing, because
        ' the final rectangle size is not known yet.
        Me._InCreation = True
    End Sub

    '-------------------
    'IMAGE PATH
    '-------------------
    Protected _CashedImage As Image
    ''' <summary>
    ''' Lazily loaded image for the stored path. The cache is filled on first access and kept until
    ''' a reset disposes it.
    ''' </summary>
    Public ReadOnly Property ObjectImage() As Image
        Get
            ' When the file is missing the cache stays Nothing, so every later access checks the
            ' disk again.
            If _CashedImage Is Nothing Then
                ' The stored value is relative to the environment images folder. It is
                ' concatenated with ImagesPath to rebuild the full file path.
                Dim Val As IVeltaNoValueHolder = CType(Me.Class.AllPropertyDefinitions("ImagePath", -1), IVeltaNoValueHolder)
                If File.Exists(Environment.ImagesPath & Val.GetValue(Me, True)) Then
                    _CashedImage = Image.FromFile(Environment.ImagesPath & Val.GetValue(Me, True))
                End If
                If Not _CashedImage Is Nothing Then
                    ' Stored flip flags are applied first, so a reloaded image shows the same
                    ' orientation that Flip produced on the earlier cached copy.
                    ApplyFlipToLoadedImage()
                End If
                ' Resizing waits until creation ends, because the displayed area is still changing
                ' then. An image loaded during creation keeps its file size until the cache is
                ' reset.
                If Not _CashedImage Is Nothing AndAlso Not Me.InCreation Then SizeImage()
            End If
            Return _CashedImage
        End Get
    End Property

    ''' <summary>
    ''' Relative image path, read from and written to the class property definition named ImagePath.
    ''' The getter returns an empty string when the class has no such property.
    ''' </summary>
    Public Property ImagePath() As String
        Get
            Dim Res As String = ""
            Dim Val As IVeltaNoValueHolder = CType(Me.Class.AllPropertyDefinitions("ImagePath", -1), IVeltaNoValueHolder)
            If Not Val Is Nothing Then Res = Val.GetValue(Me, True)
            Return Res
        End Get
        Set(ByVal value As String)
            ' A null assignment is ignored and keeps the current path and image.
            If value Is Nothing Then Exit Property
            ' Files outside the images folder are first copied into the environment. If the copy
            ' returns Nothing, the old path and cached image stay unchanged.
            If IsImageFileInEnvironmentAlready(value) = False Then
                value = Environment.CopyImageFileToEnvironment(value)
                If value Is Nothing Then Exit Property
            End If
            Dim Val As IVeltaNoValueHolder = CType(Me.Class.AllPropertyDefinitions("ImagePath", -1), IVeltaNoValueHolder)
            ' The images folder prefix is cut off before storing, so the value stays relative and
            ' is recombined with ImagesPath when read.
            Val.SetValue(Me, Environment.TruncateImageEnvPathFromFilePath(value), True, False)
            ' The cached image belongs to the old path, so it is disposed and cleared. The next
            ' ObjectImage access then loads the new file.
            If _CashedImage Is Nothing = False Then _CashedImage.Dispose()
            _CashedImage = Nothing
        End Set
    End Property


    'LAST SELECTED IMAGE FILE PATH / RATIO
    Shared _LastSelectedImageFilePath As String
    ''' <summary>
    ''' Shared across all instances. Setting it also recomputes LastSelectedImageImageRatio from the
    ''' file, so the two always change together.
    ''' </summary>
    Public Shared Property LastSelectedImageFilePath() As String
        Get
            Return _LastSelectedImageFilePath
        End Get
        Set(ByVal value As String)
            ' The path is stored before the ratio is computed, because SetLastSelectedImageRatio
            ' reads it back through the property.
            _LastSelectedImageFilePath = value
            SetLastSelectedImageRatio()
        End Set
    End Property

    ''' <summary>
    ''' Width divided by height of the last selected image, or -1 when no image has been selected or
    ''' the file could not be opened as an image.
    ''' </summary>
    Shared _LastSelectedImageImageRatio As Double = -1
    Public Shared ReadOnly Property LastSelectedImageImageRatio() As Double
        Get
            Return _LastSelectedImageImageRatio
        End Get
    End Property

    ''' <summary>
    ''' Opens the file only to read its dimensions, then disposes it. For example, an 800 by 600
    ''' image gives 800 / 600 = 1.333.
    ''' </summary>
    Private Shared Sub SetLastSelectedImageRatio()
        Dim TempImage As Image = Nothing
        Try
            TempImage = Image.FromFile(LastSelectedImageFilePath)
        Catch ex As Exception
            ' Any load failure, such as a missing file or a non-image file, resets the ratio to -1
            ' instead of keeping the previous one.
            _LastSelectedImageImageRatio = -1
            Exit Sub
        End Try
        ' VB's / operator on two Integer sizes yields a Double, so the fraction is kept.
        _LastSelectedImageImageRatio = TempImage.Width / TempImage.Height
        TempImage.Dispose()
    End Sub

    '-------------------
    'RATIO
    '-------------------
    Protected _Ratio As Double = -1
    ''' <summary>
    ''' Plain stored ratio with -1 as the unset default. Nothing in this class derives it from the
    ''' image.
    ''' </summary>
    Public Overrides Property Ratio() As Double
        Get
            Return _Ratio
        End Get
        Set(ByVal value As Double)
            _Ratio = value
        End Set
    End Property

    '----------------------
    'HIT TEST / DRAWING
    '----------------------
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                                 ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, _
                                                 Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, _
                                                                   Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement

        ' The first entry of the context is treated as the parent element. Its first scale value
        ' is used below when offsetting the path by the margin.
        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        ' Returns Nothing (no hit) for objects with no construction points, hidden objects and
        ' background objects, so the code below always has geometry to test.
        If ConstructionPoints.Count = 0 Then Return Nothing
        If Me.Displayed = False Then Exit Function
        If Me.IsBackgroundObject Then Return Nothing

        Dim Res As VeltaNoGraphicalElement = Nothing

        ' The base class test runs first and its element wins. The image area is tested only when
        ' the base reports nothing.
        Res = MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, _
                             SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
        If Not Res Is Nothing Then Return Res

        Dim Angle As Integer = GetContextAngle(Context, False, False)
        Dim Position As Point = GetContextPosition(Context, False, 0)

        Dim NewZoomRatioX As Single
        Dim NewZoomRatioY As Single
        ' With scaling on and a parent present, X uses this object's combined scale and Y uses the
        ' parent's combined scale, each multiplied by the zoom. Otherwise both use the raw zoom.
        If Not Me.ParentGraphicalElement Is Nothing And ConsiderScale Then
            NewZoomRatioX = GetCombinedScalesEx(False) * ZoomRatio
            NewZoomRatioY = Me.ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
        Else
            NewZoomRatioX = ZoomRatio
            NewZoomRatioY = ZoomRatio
        End If
        NewZoomRatioX *= SourceScale
        NewZoomRatioY *= SourceScale

        ' The cached drawing path is cloned, because scaling and translating change the path in
        ' place and must not alter the cache.
        Dim LocalGraphicsPath As GraphicsPath = GetScaledAndTranslatedPath(CType(DrawingPath.Clone(), GraphicsPath), NewZoomRatioX, NewZoomRatioY, Angle, Position, Nothing)
        LocalGraphicsPath = GetPathOffSetted(LocalGraphicsPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)

        ' A point inside the filled rectangle is a hit. Otherwise the outline is tested with a
        ' widened pen to give a margin around the edge.
        If LocalGraphicsPath.IsVisible(AbsoluteMousePosition, GraphicalDisplayGraphics) Then
            Res = Me
        Else
            Dim LocalPen As Pen = CType(HighlightedPen(ZoomRatio).Clone, Pen)
            ' When the object's own pen is thinner than 10, the test pen is set to width 10. For
            ' example, a 2-wide outline still catches clicks within about 5 units of the edge.
            If Me.Pen(1, Nothing).Width < 10 Then LocalPen.Width = 10
            If LocalGraphicsPath.IsOutlineVisible(AbsoluteMousePosition, LocalPen, GraphicalDisplayGraphics) Then
                Res = Me
            End If
            LocalPen.Dispose()
        End If
        LocalGraphicsPath.Dispose()

        Return Res
    End Function

    'HIGHLIGHTED BRUSH STUFF
    Protected _CashedHighlightedBrush As SolidBrush
    ''' <summary>
    ''' Translucent hover brush built from the inverse of the background color with alpha 64 of 255
    ''' (about 25 percent). It is cached on first use, so later calls with a different BackColor get
    ''' the same brush until a reset clears it.
    ''' </summary>
    Default Protected ReadOnly Property HighlightedBrush(ByVal BackColor As Color) As SolidBrush
        Get
            If _CashedHighlightedBrush Is Nothing Then
                Dim InvBGColor As Color = GetInvertedColor(BackColor)
                Dim LocalColor As Color = Color.FromArgb(64, InvBGColor.R, InvBGColor.G, InvBGColor.B)
                _CashedHighlightedBrush = New SolidBrush(LocalColor)
            End If
            Return _CashedHighlightedBrush
        End Get
    End Property

    ''' <summary>
    ''' Drawing path at scale 1, computed once and reused until the base class clears the cache.
    ''' </summary>
    Protected Overrides ReadOnly Property DrawingPath() As Drawing2D.GraphicsPath
        Get
            If _CashedDrawingPath Is Nothing Then _CashedDrawingPath = Me.GetDrawingPath(1)
            Return _CashedDrawingPath
        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive substring test. For example, "C:\Env\Images\a.png" counts as already in the
    ''' environment when ImagesPath is "c:\env\images\".
    ''' </summary>
    Private Function IsImageFileInEnvironmentAlready(ByVal ImagePath As String) As Boolean
        If ImagePath Is Nothing Then Return False
        If ImagePath.ToUpper.Contains(Environment.ImagesPath.ToUpper) = True Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Paints the image into the scaled bounds of the drawing path, rotated about the object
    ''' position. The base then draws its outline and children on top.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, _
                              ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, _
                                                Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, _
                                                               Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        ' Hidden objects and, during print rendering, non-printable objects draw nothing, not even
        ' the base outline.
        If Me.Displayed = False Then Exit Sub

        If Printable = False AndAlso VeltaNoGlobalStuff.DrawForPrint = True Then Exit Sub

        ' Reading ObjectImage here may load and resize the image. Objects still being created show
        ' only what the base draws.
        If Not Me.ObjectImage Is Nothing And Me.InCreation = False Then
            Dim VisualPath As GraphicsPath = CType(Me.DrawingPath.Clone, GraphicsPath)

            Dim adjustedZoomRatio As Single
            ' Fills adjustedZoomRatio with the horizontal factor that includes the object's
            ' scales, while ZoomRatio is passed on as the vertical factor.
            Me.GetScaleFactors(Context, ZoomRatio, adjustedZoomRatio, ConsiderScale)

            ' The pixel offset is converted back to unscaled units. For example, an offset of 50
            ' at zoom 2 gives 25, and the result is rounded to an Integer.
            Dim LocalDrawingAreaX As Integer = CInt(DrawingAreaOffSet.X) / ZoomRatio
            Dim LocalDrawingAreaY As Integer = CInt(DrawingAreaOffSet.Y) / ZoomRatio

            GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

            Dim ObjectOffSet As Point = New Point(LocalDrawingAreaX, LocalDrawingAreaY)
            Dim Angle As Integer = GetContextAngle(Context, False, False)
            Dim Position As Point = GetContextPosition(Context, False, 0)
            ' Angle 0 is passed here because rotation is applied to the Graphics below. That keeps
            ' the destination rectangle axis-aligned for DrawImage.
            Dim LocalDrawingPath As GraphicsPath = GetScaledAndTranslatedPath(VisualPath, adjustedZoomRatio, ZoomRatio, 0, Position, ObjectOffSet)
            LocalDrawingPath = GetPathOffSetted(LocalDrawingPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)
            ' The path bounds are rounded into the integer rectangle that the image is stretched
            ' into.
            Dim LocalDrawingPathBounds As RectangleF = LocalDrawingPath.GetBounds()
            Dim DestinationBounds As New Rectangle
            DestinationBounds.X = CInt(LocalDrawingPathBounds.Location.X)
            DestinationBounds.Y = CInt(LocalDrawingPathBounds.Location.Y)
            DestinationBounds.Width = CInt(LocalDrawingPathBounds.Width)
            DestinationBounds.Height = CInt(LocalDrawingPathBounds.Height)

            Dim TempOffSet As Point = Me.GetContextOffset(Context)
            ' Print rendering ignores the context offset, so the rotation pivot matches the
            ' unshifted printed geometry.
            If VeltaNoGlobalStuff.DrawForPrint Then
                TempOffSet.X = 0
                TempOffSet.Y = 0
            End If

            ' Every ApplyRotation must be followed by RemoveRotation with the same arguments,
            ' because the Graphics object is shared with the base class and later drawing.
            GraphicalDisplayGraphics = ApplyRotation(GraphicalDisplayGraphics, Angle, ZoomRatio, Position, TempOffSet, ObjectOffSet)
            Dim GreyScaleImage As Image = Nothing
            ' For monochrome printing a grey copy is drawn. GetGreyScaleImage returns Nothing for
            ' images that are not bitmaps, and then nothing is drawn.
            If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
                GreyScaleImage = GetGreyScaleImage(Me.ObjectImage)
            Else
                GreyScaleImage = Me.ObjectImage
            End If
            If Not GreyScaleImage Is Nothing Then
                ' On screen in dark mode the image is drawn through a gamma of 2.2. Printing
                ' always uses the plain overload.
                If Not Session.IsPrinting AndAlso Session.DarkMode Then
                    Using attrs As ImageAttributes = New ImageAttributes()
                        attrs.SetGamma(2.2)
                        GraphicalDisplayGraphics.DrawImage(GreyScaleImage, DestinationBounds, 0, 0, GreyScaleImage.Width, GreyScaleImage.Height, GraphicsUnit.Pixel, attrs)
                    End Using
                Else
                    GraphicalDisplayGraphics.DrawImage(GreyScaleImage, DestinationBounds)
                End If
            End If
            ' Only a temporary grey copy is disposed. The cached image itself must survive for
            ' later paints.
            If Not GreyScaleImage Is Nothing AndAlso Not GreyScaleImage Is ObjectImage Then
                GreyScaleImage.Dispose()
            End If

            ' Undoes the rotation with the same pivot, so the base Draw below works in unrotated
            ' coordinates.
            GraphicalDisplayGraphics = RemoveRotation(GraphicalDisplayGraphics, Angle, ZoomRatio, Position, TempOffSet, ObjectOffSet)
            LocalDrawingPath.Dispose()
        End If

        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, _
                    ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

    End Sub

    ''' <summary>
    ''' Redraws the image for the selected state, then lets the base draw the selection decorations.
    ''' Unlike Draw, it skips printing checks and grey conversion.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                       ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, _
                       Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, _
                                      Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, _
                                                     Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, _
                                                                    Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        If ConstructionPoints.Count = 0 Then Exit Sub
        ' During creation the selection is drawn only in the active view.
        If InCreation And (Not ForActiveView) Then Exit Sub

        If Me.Displayed = False Then Exit Sub

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        ' A fresh path at scale 1 is requested here instead of the cached DrawingPath, and it is
        ' cloned before being transformed.
        Dim VisualPath As GraphicsPath = CType(Me.GetDrawingPath(1).Clone, GraphicsPath)

        Dim adjustedZoomRatio As Single
        Me.GetScaleFactors(Context, ZoomRatio, adjustedZoomRatio, ConsiderScale)

        ' Same offset conversion as in Draw: an offset of 50 at zoom 2 becomes 25 unscaled units.
        Dim LocalDrawingAreaX As Integer = CInt(DrawingAreaOffSet.X) / ZoomRatio
        Dim LocalDrawingAreaY As Integer = CInt(DrawingAreaOffSet.Y) / ZoomRatio

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim ObjectOffSet As Point = New Point(LocalDrawingAreaX, LocalDrawingAreaY)
        Dim Angle As Integer = GetContextAngle(Context, False, False)
        Dim Position As Point = GetContextPosition(Context, False, 0)
        Dim LocalDrawingPath As GraphicsPath = GetScaledAndTranslatedPath(VisualPath, adjustedZoomRatio, ZoomRatio, 0, Position, ObjectOffSet)
        LocalDrawingPath = GetPathOffSetted(LocalDrawingPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)
        Dim LocalDrawingPathBounds As RectangleF = LocalDrawingPath.GetBounds()
        Dim DestinationBounds As New Rectangle
        DestinationBounds.X = CInt(LocalDrawingPathBounds.Location.X)
        DestinationBounds.Y = CInt(LocalDrawingPathBounds.Location.Y)
        DestinationBounds.Width = CInt(LocalDrawingPathBounds.Width)
        DestinationBounds.Height = CInt(LocalDrawingPathBounds.Height)

        Dim TempOffSet As Point = Me.GetContextOffset(Context)

        ' Rotation is applied to the Graphics only around the image call and removed before the
        ' base method runs.
        GraphicalDisplayGraphics = ApplyRotation(GraphicalDisplayGraphics, Angle, ZoomRatio, Position, TempOffSet, ObjectOffSet)
        If Not Me.ObjectImage Is Nothing Then GraphicalDisplayGraphics.DrawImage(Me.ObjectImage, DestinationBounds)
        GraphicalDisplayGraphics = RemoveRotation(GraphicalDisplayGraphics, Angle, ZoomRatio, Position, TempOffSet, ObjectOffSet)

        LocalDrawingPath.Dispose()

        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, _
                            DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, _
                            SourceAngle, SourceScale, SourcePosition, MarginOffSet)

    End Sub

    ''' <summary>
    ''' Hover feedback fills the object's outline with a translucent brush. It does not call the
    ''' base method.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                       ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, _
                                             Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                                            Optional ByVal BrushForHighlight As SolidBrush = Nothing, _
                                                           Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, _
                                                                    Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        ' The first context entry is again taken as the parent element for the margin offset.
        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim VisualPath As GraphicsPath = CType(Me.GetDrawingPath(1).Clone, GraphicsPath)

        Dim adjustedZoomRatio As Single
        Me.GetScaleFactors(Context, ZoomRatio, adjustedZoomRatio, ConsiderScale)

        Dim LocalDrawingAreaX As Integer = CInt(DrawingAreaOffSet.X) / ZoomRatio
        Dim LocalDrawingAreaY As Integer = CInt(DrawingAreaOffSet.Y) / ZoomRatio

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim ObjectOffSet As Point = New Point(LocalDrawingAreaX, LocalDrawingAreaY)
        Dim Angle As Integer = GetContextAngle(Context, False, False)
        Dim Position As Point = GetContextPosition(Context, False, 0)
        ' Unlike Draw, the angle is built into the path itself, because FillPath needs no
        ' axis-aligned rectangle and no Graphics rotation.
        Dim LocalDrawingPath As GraphicsPath = GetScaledAndTranslatedPath(VisualPath, adjustedZoomRatio, ZoomRatio, Angle, Position, ObjectOffSet)
        LocalDrawingPath = GetPathOffSetted(LocalDrawingPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)
        Dim TempSolidBrush As SolidBrush
        ' A caller-supplied brush overrides the cached one. Neither brush is disposed here: the
        ' cached brush belongs to this object and is released by the reset methods.
        If BrushForHighlight Is Nothing Then
            TempSolidBrush = Me.HighlightedBrush(BackColor)
        Else
            TempSolidBrush = BrushForHighlight
        End If
        GraphicalDisplayGraphics.FillPath(TempSolidBrush, LocalDrawingPath)
        LocalDrawingPath.Dispose()

    End Sub

    ''' <summary>
    ''' Ends creation mode so Draw shows the image and later loads resize it. Objects inside a
    ''' layout block are sent behind their siblings.
    ''' </summary>
    Public Overrides Sub ResetInCreation(Optional ByVal UI As VeltaNoInterfaces.IVeltaNoUI = Nothing)
        _InCreation = False
        If Not Me.ParentLayoutBlock Is Nothing Then Me.SendToBack(False)
    End Sub

    ''' <summary>
    ''' Shrinks the cached image to at most the displayed area in pixels, and replaces and disposes
    ''' the original.
    ''' </summary>
    Private Sub SizeImage()

        Dim TempImage As Image = _CashedImage

        If TempImage Is Nothing Then Exit Sub
        ' A zero-sized area would give a zero target size, so the image is left as loaded.
        If Me.DisplayedArea.Width = 0 OrElse Me.DisplayedArea.Height = 0 Then Exit Sub

        ' Each axis is scaled on its own and capped at 1, so images are never enlarged and their
        ' proportions can change. For example, 800 by 600 pixels in a 400 by 600 pixel area
        ' becomes 400 by 600.
        Dim RatioH As Double = (Me.DisplayedArea.Width * cstPixelPerVeltaNoUnit) / TempImage.Width
        If RatioH > 1 Then RatioH = 1
        Dim RatioV As Double = (Me.DisplayedArea.Height * cstPixelPerVeltaNoUnit) / TempImage.Height
        If RatioV > 1 Then RatioV = 1

        ' The new bitmap is created before the original is disposed, because the copy reads from
        ' it.
        _CashedImage = New Bitmap(TempImage, New Size(CInt(TempImage.Width * RatioH), CInt(TempImage.Height * RatioV)))

        TempImage.Dispose()

    End Sub

    ''' <summary>
    ''' When the base reports that no reset happened, this returns False at once and leaves its own
    ''' caches untouched.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        ' Clears the hover brush and the cached flip property definitions, so the flags are
        ' re-read from the property store on next access. The image itself is kept.
        If _CashedHighlightedBrush Is Nothing = False Then _CashedHighlightedBrush.Dispose()
        _CashedHighlightedBrush = Nothing
        _CashedHFlippedPropertyDefinition = Nothing
        _CashedVFlippedPropertyDefinition = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Public way to force the image to reload from disk on the next ObjectImage access.
    ''' </summary>
    Public Sub ResetCashedImage()
        If _CashedImage Is Nothing = False Then _CashedImage.Dispose()
        _CashedImage = Nothing
    End Sub

    ''' <summary>
    ''' Clears the image and the hover brush after a successful base reset. The next paint reloads,
    ''' flips and resizes the image.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then Return False
        If _CashedImage Is Nothing = False Then _CashedImage.Dispose()
        _CashedImage = Nothing
        If _CashedHighlightedBrush Is Nothing = False Then _CashedHighlightedBrush.Dispose()
        _CashedHighlightedBrush = Nothing
        Return True
    End Function

    ''' <summary>
    ''' When a flip property changes, its cached definition is dropped and the graphics are reset,
    ''' so the image reloads with the new orientation.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        Select Case True
            ' Matches only while the cached definition is set, that is after a flip getter has run
            ' since the last reset. Otherwise nothing is cached that could be stale.
            Case ReferencePropertyDefinition Is _CashedHFlippedPropertyDefinition
                _CashedHFlippedPropertyDefinition = Nothing
                Me.ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedVFlippedPropertyDefinition
                _CashedVFlippedPropertyDefinition = Nothing
                Me.ResetGraphicalCashes()
        End Select
    End Sub

    '----------------------------------
    'FLIP / ROTATE
    '----------------------------------
    Protected _CashedVFlipped As Boolean
    ''' <summary>
    ''' Cached property definition that marks whether _CashedVFlipped is valid. Nothing means the
    ''' flag must be re-read.
    ''' </summary>
    Private _CashedVFlippedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Vertical flip flag stored as the object's VFlipped property text. Only the TRUE constant
    ''' counts as true; any other text reads as false.
    ''' </summary>
    Private Property VFlipped() As Boolean
        Get
            If _CashedVFlippedPropertyDefinition Is Nothing Then
                _CashedVFlippedPropertyDefinition = Me.Class.AlreadyFoundAllPropertyDefinitions("VFlipped", True)
                Dim LocalString As String = _CashedVFlippedPropertyDefinition.GetValue(Me, True)
                If LocalString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedVFlipped = True
                Else
                    _CashedVFlipped = False
                End If
            End If
            Return _CashedVFlipped
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value does nothing. Otherwise the constant is written and the
            ' cached definition is cleared, so the next read fetches the new value.
            If value = Me.VFlipped Then Exit Property
            Dim TempPD As VeltaNoPropertyDefinition = Me.Class.AlreadyFoundAllPropertyDefinitions("VFlipped", True)
            Select Case value
                Case True
                    TempPD.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    TempPD.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            _CashedVFlippedPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Last value read for the HFlipped property, valid only while
    ''' _CashedHFlippedPropertyDefinition is set.
    ''' </summary>
    Protected _CashedHFlipped As Boolean
    ''' <summary>
    ''' Cached property definition that marks whether _CashedHFlipped is valid. Nothing means the
    ''' flag must be re-read.
    ''' </summary>
    Private _CashedHFlippedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Horizontal flip flag stored as the object's HFlipped property text, read and written the
    ''' same way as VFlipped.
    ''' </summary>
    Private Property HFlipped() As Boolean
        Get
            If _CashedHFlippedPropertyDefinition Is Nothing Then
                _CashedHFlippedPropertyDefinition = Me.Class.AlreadyFoundAllPropertyDefinitions("HFlipped", True)
                Dim LocalString As String = _CashedHFlippedPropertyDefinition.GetValue(Me, True)
                If LocalString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedHFlipped = True
                Else
                    _CashedHFlipped = False
                End If
            End If
            Return _CashedHFlipped
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value does nothing. Otherwise the constant is written and the
            ' cached definition is cleared, so the next read fetches the new value.
            If value = Me.HFlipped Then Exit Property
            Dim TempPD As VeltaNoPropertyDefinition = Me.Class.AlreadyFoundAllPropertyDefinitions("HFlipped", True)
            Select Case value
                Case True
                    TempPD.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    TempPD.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            _CashedHFlippedPropertyDefinition = Nothing
        End Set
    End Property


    ''' <summary>
    ''' The base flips the rectangle geometry. Here the matching flag is toggled and an already
    ''' loaded image is flipped in place, so no reload is needed.
    ''' </summary>
    Public Overrides Sub Flip(ByVal ReferenceGraphicalElement As VeltaNoGraphicalElement, ByVal FlipOrientation As VeltaNoGraphicalElement.FlipOrientations, _
                               Optional ByVal ReferenceDisplayedArea As Rectangle = Nothing)
        MyBase.Flip(ReferenceGraphicalElement, FlipOrientation, ReferenceDisplayedArea)
        Select Case FlipOrientation
            Case FlipOrientations.Horizontal
                Me.HFlipped = Not Me.HFlipped
                If Not _CashedImage Is Nothing Then _CashedImage.RotateFlip(RotateFlipType.RotateNoneFlipX)
            ' Every orientation other than Horizontal is treated as a vertical flip.
            Case Else
                Me.VFlipped = Not Me.VFlipped
                If Not _CashedImage Is Nothing Then _CashedImage.RotateFlip(RotateFlipType.RotateNoneFlipY)
        End Select
    End Sub
    ''' <summary>
    ''' Brings a freshly loaded image into line with the stored flags. It is called only from
    ''' ObjectImage after the cache is filled, so the ObjectImage check returns the loaded image and
    ''' does not recurse.
    ''' </summary>
    Private Sub ApplyFlipToLoadedImage()
        If Me.ObjectImage Is Nothing Then Exit Sub
        If Not Me.VFlipped Then _CashedImage.RotateFlip(RotateFlipType.Rotate180FlipX)
        If Me.HFlipped Then _CashedImage.RotateFlip(RotateFlipType.RotateNoneFlipX)
    End Sub

    ''' <summary>
    ''' Turns the Graphics by Angle about the scaled object position: translate to the pivot,
    ''' rotate, translate back. For example, position (10,20) at scale 2 with no offsets pivots
    ''' about (20,40).
    ''' </summary>
    Private Function ApplyRotation(ByVal CurrentGraphics As Graphics, ByVal Angle As Integer, ByVal CurrentScale As Single, ByVal UnscaledPosition As Point, _
                                   ByVal MarginOffSet As Point, ByVal DisplayOffSet As Point) As Graphics
        ' The margin and display offsets are added before scaling, so the pivot matches the
        ' translated path.
        UnscaledPosition.Offset(MarginOffSet)
        UnscaledPosition.Offset(DisplayOffSet)
        Dim ScaledTranslate As New Point(CInt(UnscaledPosition.X * CurrentScale), CInt(UnscaledPosition.Y * CurrentScale))
        CurrentGraphics.TranslateTransform(ScaledTranslate.X, ScaledTranslate.Y)
        CurrentGraphics.RotateTransform(Angle)
        CurrentGraphics.TranslateTransform(-ScaledTranslate.X, -ScaledTranslate.Y)
        Return CurrentGraphics
    End Function
    ''' <summary>
    ''' Inverse of ApplyRotation. It must get identical arguments, otherwise the Graphics keeps a
    ''' leftover rotation for later drawing.
    ''' </summary>
    Private Function RemoveRotation(ByVal CurrentGraphics As Graphics, ByVal Angle As Integer, ByVal CurrentScale As Single, ByVal UnscaledPosition As Point, _
                                    ByVal MarginOffSet As Point, ByVal DisplayOffSet As Point) As Graphics
        UnscaledPosition.Offset(MarginOffSet)
        UnscaledPosition.Offset(DisplayOffSet)
        Dim ScaledTranslate As New Point(CInt(UnscaledPosition.X * CurrentScale), CInt(UnscaledPosition.Y * CurrentScale))
        CurrentGraphics.TranslateTransform(ScaledTranslate.X, ScaledTranslate.Y)
        CurrentGraphics.RotateTransform(0 - Angle)
        CurrentGraphics.TranslateTransform(-ScaledTranslate.X, -ScaledTranslate.Y)

        Return CurrentGraphics
    End Function

    '------------------------------------------------
    'FORMAT PAINTER
    '------------------------------------------------
    Public Shared Function IsImageFile(ByVal FileName As String) As Boolean
        ' Opening the file as a bitmap serves as the test: any exception means it is not a
        ' readable image. The using block disposes it at once.
        Try
            Using bmp As New System.Drawing.Bitmap(FileName)
            End Using
            Return True
        Catch
        End Try

        ' Falls back to treating the name as relative to the current session's images folder, the
        ' same form ImagePath stores.
        Try
            Using bmp As New System.Drawing.Bitmap(VeltaNoGlobalStuff.Session.Environment.ImagesPath & FileName)
            End Using
            Return True
        Catch
        End Try

        Return False
    End Function

    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
        'Nothing to do for now
    End Sub

    ''' <summary>
    ''' Adds an exported image entry for printable objects, then, when DrawLine is set, the base
    ''' outline entries. Any exception is swallowed and the list gathered so far is returned.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)

        If Not Me.Printable Then Return AlreadyExportedObjects

        Try
            Dim ImageRectangle As New GraphicsPath
            ImageRectangle.AddRectangle(Me.DisplayedArea)

            Dim Angle As Integer = GetContextAngle(GraphicalContext, False, False)
            Dim Position As Point = GetContextPosition(GraphicalContext, False, 0)
            Dim ExportScale As Single
            Me.GetScaleFactors(GraphicalContext, 1, ExportScale, True)

            ' Only the object's scale is applied here. Rotation and position are applied to the
            ' corner point further down.
            Dim TransformedImageRectangle As GraphicsPath = GetScaledAndTranslatedPath(ImageRectangle, ExportScale, 1, 0, Nothing, Nothing)

            Dim IMageWidth As Integer = CInt(TransformedImageRectangle.GetBounds.Width)
            Dim ImageHeight As Integer = CInt(TransformedImageRectangle.GetBounds.Height)

            ' The minimums start at 0, so only negative coordinates lower them. For example,
            ' corners at (-5,3) and (40,30) give (-5,0).
            Dim DrawingPathMinX As Integer = 0
            Dim DrawingPathMinY As Integer = 0
            For Each CurPoint As PointF In TransformedImageRectangle.PathPoints

                If CurPoint.X < DrawingPathMinX Then
                    DrawingPathMinX = CInt(CurPoint.X)
                End If
                If CurPoint.Y < DrawingPathMinY Then
                    DrawingPathMinY = CInt(CurPoint.Y)
                End If
            Next
            TransformedImageRectangle.Dispose()

            Dim ImageTopLeftCornerWithoutOffSet As New Point(DrawingPathMinX, DrawingPathMinY)
            ' The top-left corner is rotated by the object angle and then moved to the object
            ' position, giving the anchor of the exported image.
            Dim TopLeftCornerWithoutOffSet As Point = VeltaNoGraphicalElement.RotatePoint(ImageTopLeftCornerWithoutOffSet, Angle)
            Dim TopLeftCorner As Point = TopLeftCornerWithoutOffSet
            TopLeftCorner.Offset(Position)

            Dim ExportedImageTopLeftPoint As New List(Of Point)
            ExportedImageTopLeftPoint.Add(TopLeftCorner)

            ' The full path is rebuilt from the images folder. An image whose original size comes
            ' back empty is not added.
            Dim ExportedImageObject = New VeltaNoExportedImageObject(ExportedImageTopLeftPoint, IMageWidth, ImageHeight, Angle, Environment.ImagesPath & Me.ImagePath)
            'Only export image if not empty
            If ExportedImageObject.OriginalImageSize.IsEmpty = False Then
                AlreadyExportedObjects.Add(ExportedImageObject)
            End If

            'If DrawLine property is turned on, we add the exported drawing objects to be drawed
            If MyBase.DrawLine Then
                AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)
            End If

        Catch ex As Exception
        End Try
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Copies this object's image file into the package's images folder, keeping the same relative
    ''' path. Nothing happens when the source is missing or when the target already exists.
    ''' </summary>
    Protected Overrides Sub CopyImageFileForPackage(ByVal PackagedObjects As VeltaNoDictionary, ByVal SourceWorkObject As VeltaNoWorkObject)
        Dim SourceImageObject As VeltaNoImageObject = TryCast(SourceWorkObject, VeltaNoImageObject)
        If SourceImageObject Is Nothing Then Exit Sub
        Dim DestinationPackage As VeltaNoPackage = TryCast(PackagedObjects.List(0), VeltaNoPackage)
        If DestinationPackage Is Nothing Then Exit Sub
        Dim SourceFilePath As String = SourceWorkObject.Environment.ImagesPath & SourceImageObject.ImagePath
        Dim DestinationFilePath As String = DestinationPackage.ImagesPath & SourceImageObject.ImagePath
        If System.IO.File.Exists(SourceFilePath) = True Then
            If System.IO.File.Exists(DestinationFilePath) = False Then
                Try
                    ' The target folder is created first, because relative paths can include
                    ' subfolders. Copy errors are ignored, so packaging continues.
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(DestinationFilePath))
                    System.IO.File.Copy(SourceFilePath, DestinationFilePath, True)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a new grey bitmap the caller must dispose, or Nothing when the source is not a
    ''' Bitmap.
    ''' </summary>
    Private Function GetGreyScaleImage(ByVal SourceImage As Image) As Bitmap
        Dim SourceBmp As Bitmap = TryCast(SourceImage, Bitmap)
        If SourceBmp Is Nothing Then Return Nothing
        ' Each output channel is 0.3 red + 0.59 green + 0.11 blue, and alpha passes through. For
        ' example, pure red (255,0,0) becomes about (77,77,77).
        Dim colorMatrix As ColorMatrix = New ColorMatrix(New Single()() {
                                                         New Single() {0.3, 0.3, 0.3, 0, 0},
                                                         New Single() {0.59, 0.59, 0.59, 0, 0},
                                                         New Single() {0.11, 0.11, 0.11, 0, 0},
                                                         New Single() {0, 0, 0, 1, 0},
                                                         New Single() {0, 0, 0, 0, 1}})
        Dim grayImage As New Bitmap(SourceBmp)
        Using attrs As ImageAttributes = New ImageAttributes()
            attrs.SetColorMatrix(colorMatrix)
            Using g As Graphics = Graphics.FromImage(grayImage)
                g.DrawImage(grayImage, New Rectangle(0, 0, grayImage.Width, grayImage.Height), 0, 0, grayImage.Width, grayImage.Height, GraphicsUnit.Pixel, attrs)
            End Using
        End Using

        Return grayImage
    End Function

End Class
