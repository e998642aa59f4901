' Paints the thumbnails of one library folder in a PictureBox, sizes itself and its enclosing
' container from the folder's contents, and turns mouse input into hover tooltips, selection, a
' context menu and drag-to-reorder. Layout is computed on demand by GetThumnailArea, which also
' records where the medium and large regions start as it places small and medium items, so
' SetDimensions walks every thumbnail in list order before Draw and HitTest rely on those tops.
' Each real mouse move restarts a hover timer whose first tick shows a tooltip. While the mouse is
' captured, moves feed ThumbnailMovingPosition, and MouseUp either runs the move or changes the
' selection.
Imports ElviNo
Imports System.Drawing.Drawing2D

Public Class VeltaNoThumbnailViewer
    Inherits PictureBox

    Public Sub New()
        ' The minimum height is also the height SetDimensions gives a folder with no thumbnails,
        ' for example 125 pixels at a scaling ratio of 1.25.
        Me.MinimumSize = New Size(0, CInt(100 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that the SizeChanged handler follows whichever container
    ''' ParentChanged finds; reassigning the field moves the subscription.
    ''' </summary>
    Private WithEvents _ParentContainer As VeltaNoContainer
    Private ReadOnly Property ParentContainer As VeltaNoContainer
        Get
            Return _ParentContainer
        End Get
    End Property
    ''' <summary>
    ''' Searched again on every read, with no caching, so the result tracks re-parenting; many
    ''' handlers below dereference it directly.
    ''' </summary>
    Public ReadOnly Property ParentLibraryEditor As VeltaNoLibraryEditor
        Get
            Dim TestControl As System.Windows.Forms.Control = Nothing
            Dim FoundLibraryEditor As VeltaNoLibraryEditor
            TestControl = Me
            Do
                ' Walks up from the direct parent; Nothing when no ancestor is a
                ' VeltaNoLibraryEditor.
                FoundLibraryEditor = TryCast(TestControl.Parent, VeltaNoLibraryEditor)
                If FoundLibraryEditor IsNot Nothing Then
                    Return FoundLibraryEditor
                ElseIf TestControl.Parent Is Nothing Then
                    Return Nothing
                Else
                    TestControl = TestControl.Parent
                End If
            Loop
        End Get
    End Property
    Private WithEvents _CurrentLibraryFolder As VeltaNoLibraryFolder
    Public Property CurrentLibraryFolder As VeltaNoLibraryFolder
        Get
            Return _CurrentLibraryFolder
        End Get
        Set(Value As VeltaNoLibraryFolder)
            ' Assigning the same folder again is ignored, so SetDimensions runs only when the
            ' folder actually changes.
            If Value Is _CurrentLibraryFolder Then
            Else
                _CurrentLibraryFolder = Value
                SetDimensions()
            End If
        End Set
    End Property
    ''' <summary>
    ''' All three sizes derive from the scaled large size: at ratio 1 that gives 180, 90 and 60. At
    ''' ratio 1.25 the large size is 225, small is 75, and medium 112.5 is converted to Integer by
    ''' rounding to even, giving 112.
    ''' </summary>
    Private ReadOnly Property SmallThumbailSize As Integer
        Get
            Return ScaledLargeThumnailSizeValue / 3
        End Get
    End Property
    Private ReadOnly Property MediumThumbailSize As Integer
        Get
            Return ScaledLargeThumnailSizeValue / 2
        End Get
    End Property
    Private ReadOnly Property LargeThumbailSize As Integer
        Get
            Return ScaledLargeThumnailSizeValue
        End Get
    End Property
    ''' <summary>
    ''' Written as a side effect of GetThumnailArea for small and medium items, so it is only
    ''' correct after every thumbnail has been laid out in order at the current width.
    ''' </summary>
    Private Property MediumThumbnailRegionTop As Integer
    Private Property LargeThumbnailRegionTop As Integer
    Private _MouseOverThumbnail As VeltaNoGraphicalObject
    Public Property MouseOverThumbnail As VeltaNoGraphicalObject
        Get
            ' First recalculate MouseOverThumbnail stamp which may have been changed
            If _MouseOverThumbnail IsNot Nothing Then
                ' RefreshObject may replace the stored object, so each read can return a different
                ' reference. If the refreshed object is not a VeltaNoGraphicalObject, the hover is
                ' cleared.
                _MouseOverThumbnail = TryCast(_MouseOverThumbnail.RefreshObject(), VeltaNoGraphicalObject)
            End If
            Return _MouseOverThumbnail
        End Get
        Set(Value As VeltaNoGraphicalObject)
            If _MouseOverThumbnail Is Value Then
            Else
                _MouseOverThumbnail = Value
                Invalidate()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Inset used by GetThumbnailBackgroundPath: the card starts 5 pixels into its cell and is 15
    ''' pixels shorter than the cell.
    ''' </summary>
    Private ReadOnly Property ThumbnailOffSet As Integer = 5
    Public ReadOnly Property ToolTipHelp As ToolTip
        Get
            Return _ToolTipHelp
        End Get
    End Property
    Private WithEvents _HoverTimer As New Timer
    Private ReadOnly Property HoverTimer As Timer
        Get
            Return _HoverTimer
        End Get
    End Property
    Private _PreviousMouseMovePosition As Point
    Private ReadOnly Property PreviousMouseMovePosition As Point
        Get
            Return _PreviousMouseMovePosition
        End Get
    End Property
    ''' <summary>
    ''' False until the first hover tick shows a tooltip. Once it is True, SetToolTipText no longer
    ''' shows anything, and ResetHover clears it on the next real mouse move.
    ''' </summary>
    Private Property ToolTipDisplayed As Boolean = False
    Private _ToolTipHelp As ToolTip
    Public ReadOnly Property ParentVeltaNoContainer As VeltaNoContainer '- control embedding the RalraRiaControl
        Get
            ' Unlike ParentLibraryEditor, the search tests the direct parent itself first and
            ' stops at the first VeltaNoContainer ancestor.
            If Me.Parent Is Nothing Then Return Nothing
            Dim ThisParent As Control = Me.Parent
            Do
                Dim TestContainer As VeltaNoContainer = TryCast(ThisParent, VeltaNoContainer)
                If TestContainer IsNot Nothing Then
                    Return TestContainer
                Else
                    If ThisParent.Parent Is Nothing Then
                        Return Nothing
                    Else
                        ThisParent = ThisParent.Parent
                    End If
                End If
            Loop
        End Get
    End Property
    ''' <summary>
    ''' Used both to measure list labels for truncation and to draw them, so both steps use the same
    ''' widths.
    ''' </summary>
    Private ReadOnly Property ThumbnailFont As Font = New Font("Arial", 10)
    Private _ThumbnailStringFormat As StringFormat
    Private ReadOnly Property ThumbnailStringFormat As StringFormat
        Get
            If _ThumbnailStringFormat Is Nothing Then
                _ThumbnailStringFormat = New StringFormat
                _ThumbnailStringFormat.Alignment = StringAlignment.Near
            End If
            Return _ThumbnailStringFormat
        End Get
    End Property
    ''' <summary>
    ''' Holds the drop position during a drag. It is reset when a right click happens, when a move
    ''' occurs in list mode, and after every MouseUp, and it draws its own line in Paint.
    ''' </summary>
    Public ReadOnly Property ThumbnailMovingPosition As New VeltaNoThumbnailMovingPosition(Me)
    Private _DraggedOverThumbnail As VeltaNoGraphicalObject
    Public Property DraggedOverThumbnail As VeltaNoGraphicalObject
        Get
            Return _DraggedOverThumbnail
        End Get
        Set(Value As VeltaNoGraphicalObject)
            If Value Is _DraggedOverThumbnail Then
            Else
                _DraggedOverThumbnail = Value
                Invalidate()
            End If
        End Set
    End Property
    Private _MovingThumbnailPen As Pen
    Public ReadOnly Property MovingThumbnailPen As Pen
        Get
            If _MovingThumbnailPen Is Nothing Then
                _MovingThumbnailPen = New Pen(Color.FromArgb(255, 50, 50, 50), 3)
                _MovingThumbnailPen.EndCap = System.Drawing.Drawing2D.LineCap.Round
                _MovingThumbnailPen.StartCap = System.Drawing.Drawing2D.LineCap.Round
            End If
            Return _MovingThumbnailPen
        End Get
    End Property
    ''' <summary>
    ''' Set only by a captured move outside list mode; MouseUp reads it to choose between running a
    ''' thumbnail move and changing the selection, then clears it.
    ''' </summary>
    Private Property ThumnailViewerCaptured As Boolean = False
    Private Property MouseOverPosition As Point
    ''' <summary>
    ''' -1 marks the value as not yet computed. It is fixed at the first read, for example 270 at a
    ''' ratio of 1.5, and later scaling changes do not update it.
    ''' </summary>
    Private _ScaledLargeThumnailSizeValue As Integer = -1
    Private ReadOnly Property ScaledLargeThumnailSizeValue As Integer
        Get
            If _ScaledLargeThumnailSizeValue = -1 Then _ScaledLargeThumnailSizeValue = 180 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio
            Return _ScaledLargeThumnailSizeValue
        End Get
    End Property
    ''' <summary>
    ''' Setting the property runs SetDimensions when the folder differs, so the height tested here
    ''' is already the laid-out height.
    ''' </summary>
    Public Sub Initialise(CurrentLibraryFolder As VeltaNoLibraryFolder)
        Me.CurrentLibraryFolder = CurrentLibraryFolder
        If Me.Height = 0 Then
            ParentContainer.Hide()
        Else
            If Me.BackColor <> VeltaNoGlobalStuff.Session.Environment(True).BackColor Then Me.BackColor = VeltaNoGlobalStuff.Session.Environment(True).BackColor
        End If
    End Sub
    ''' <summary>
    ''' Exits silently without a folder or an enclosing library editor, and any exception inside is
    ''' swallowed, leaving the size unchanged.
    ''' </summary>
    Public Sub SetDimensions()
        Try
            If CurrentLibraryFolder Is Nothing Then
                Exit Sub
            End If
            If ParentLibraryEditor Is Nothing Then Exit Sub

            ' A collapsed folder is hidden here but still laid out, so its height and container
            ' size stay current; final visibility is decided at the end.
            If Not CurrentLibraryFolder.Expanded Then Me.Hide()
            Dim thumbnailsGroupAllThumbnails As VeltaNoDictionary

            thumbnailsGroupAllThumbnails = CurrentLibraryFolder.GetAllThumbnails
            Me.Width = ParentLibraryEditor.Width - 25

            ' When the folder is empty, the region tops keep their previous values, which is
            ' harmless because no item will read them.
            If thumbnailsGroupAllThumbnails.Count = 0 Then
                Me.Height = MinimumSize.Height
            Else
                ' The region tops are rebuilt from the top at this width: every area is computed
                ' in order, as Draw does, so the small and medium rows set them.
                MediumThumbnailRegionTop = 0
                LargeThumbnailRegionTop = 0
                For Each CurrentThumbnail As VeltaNoGraphicalObject In thumbnailsGroupAllThumbnails.List
                    GetThumnailArea(CurrentThumbnail)
                Next
                ' The last item is laid out a second time, after the loop has fixed the region
                ' tops, so its bottom reflects the final medium and large starts.
                Dim LastGraphicalObject As VeltaNoGraphicalObject = thumbnailsGroupAllThumbnails.List(thumbnailsGroupAllThumbnails.Count - 1)
                Dim LastGraphicalObjectLocation As Rectangle = GetThumnailArea(LastGraphicalObject)
                ' The height is taken from the last item of GetAllThumbnails, so that list must
                ' end with the lowest item.
                CurrentLibraryFolder.CurrentThumnailViewerHeight = LastGraphicalObjectLocation.Bottom
                Me.Height = CurrentLibraryFolder.CurrentThumnailViewerHeight
            End If

            If ParentVeltaNoContainer IsNot Nothing Then
                ParentVeltaNoContainer.Width = Me.Width + 5
                ParentVeltaNoContainer.Left = CurrentLibraryFolder.IndentValue
                ' The container gets 30 extra pixels but is capped by the editor: at a height of
                ' 200 the container is 230, and at 400 with a cap of 300 it is 300. The folder
                ' then stores the container height, which replaces the content height written
                ' above.
                If Me.Height + 30 <= ParentLibraryEditor.MaxThumbnailViewerHeight Then
                    ParentVeltaNoContainer.Height = Me.Height + 30
                Else
                    ParentVeltaNoContainer.Height = ParentLibraryEditor.MaxThumbnailViewerHeight
                End If
                CurrentLibraryFolder.CurrentThumnailViewerHeight = ParentVeltaNoContainer.Height
            End If

            If Me.Height = 0 OrElse Not CurrentLibraryFolder.Expanded Then
                Me.Visible = False
            Else
                Me.Visible = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty rectangle for items with no size; Draw skips them, and HitTest never
    ''' matches them because an empty rectangle contains no point. Each item's position is its index
    ''' within its own size list, offset by that region's top.
    ''' </summary>
    Public Function GetThumnailArea(CurrentThumbnail As VeltaNoGraphicalObject) As Rectangle
        Dim ThumbnailArea As New Rectangle
        Dim ThumbnailSize = CurrentLibraryFolder.GetThumbnailSize(CurrentThumbnail)
        Dim ThumbnailStartY, ThumbnailHeight, ThumbnailWidth, ThumbnailIndex As Integer
        If ThumbnailSize = VeltaNoLibraryFolder.ThumbnailSizes.None Then
            Return ThumbnailArea
        Else
            Select Case ThumbnailSize
                Case VeltaNoLibraryFolder.ThumbnailSizes.List
                    ThumbnailStartY = 0
                    ThumbnailHeight = SmallThumbailSize
                    ThumbnailWidth = Me.Width - 10
                    ' List rows use the item's index among all thumbnails, start at Y 0 and do not
                    ' move the region tops.
                    ThumbnailIndex = CurrentLibraryFolder.GetAllThumbnails.List.IndexOf(CurrentThumbnail)
                Case VeltaNoLibraryFolder.ThumbnailSizes.Small
                    ThumbnailStartY = 0
                    ThumbnailHeight = SmallThumbailSize
                    ThumbnailWidth = ThumbnailHeight
                    ThumbnailIndex = CurrentLibraryFolder.SmallThumbnails.List.IndexOf(CurrentThumbnail)
                Case VeltaNoLibraryFolder.ThumbnailSizes.Medium
                    ThumbnailStartY = MediumThumbnailRegionTop
                    ThumbnailHeight = MediumThumbailSize
                    ThumbnailWidth = ThumbnailHeight
                    ThumbnailIndex = CurrentLibraryFolder.MediumThumbnails.List.IndexOf(CurrentThumbnail)
                Case VeltaNoLibraryFolder.ThumbnailSizes.Large
                    ThumbnailStartY = LargeThumbnailRegionTop
                    ThumbnailHeight = LargeThumbailSize
                    ThumbnailWidth = ThumbnailHeight
                    ThumbnailIndex = CurrentLibraryFolder.LargeThumbnails.List.IndexOf(CurrentThumbnail)
                Case Else

            End Select
            ' Only whole cells fit in a row. At width 530 and small size 60, 530 \ 60 gives 8 per
            ' row. In list mode the width is Me.Width - 10, so each row holds one item. A width
            ' below one cell still holds one item per row.
            Dim ThumbnailsPerRow As Integer = Math.Max(1, Me.Width \ ThumbnailWidth)

            ' Worked example at width 530 with small size 60: index 10 gives 8 per row, row 1 and
            ' column 2, so Y is 60 and X is 120. Columns step by the height, which equals the
            ' width for square cells; a list row always has X 0.
            ThumbnailArea.Y = ThumbnailStartY + Math.Truncate(ThumbnailIndex / ThumbnailsPerRow) * ThumbnailHeight
            ThumbnailArea.X = (ThumbnailIndex Mod ThumbnailsPerRow) * ThumbnailHeight

            ThumbnailArea.Width = ThumbnailWidth
            ThumbnailArea.Height = ThumbnailHeight
            ' After the last small item in row 1, the medium region starts at 120, and the large
            ' region starts there too unless medium items move it. Because of this, a folder with
            ' no medium items places its large items directly below the small ones.
            Select Case ThumbnailSize
                Case VeltaNoLibraryFolder.ThumbnailSizes.Small
                    MediumThumbnailRegionTop = ThumbnailArea.Y + ThumbnailArea.Height
                    LargeThumbnailRegionTop = MediumThumbnailRegionTop
                Case VeltaNoLibraryFolder.ThumbnailSizes.Medium
                    LargeThumbnailRegionTop = ThumbnailArea.Y + ThumbnailArea.Height
                Case Else
            End Select
            Return ThumbnailArea
        End If
    End Function

    ''' <summary>
    ''' Skipped while the editor suspends refresh. The background color is resynchronised with the
    ''' session environment on every paint.
    ''' </summary>
    Private Sub Draw(ThumbnailViewerGraphics As Graphics)
        If ParentLibraryEditor.SuspendRefresh Then Exit Sub
        If Me.BackColor <> VeltaNoGlobalStuff.Session.Environment(True).BackColor Then Me.BackColor = VeltaNoGlobalStuff.Session.Environment(True).BackColor
        ThumbnailViewerGraphics.SmoothingMode = SmoothingMode.AntiAlias
        If Not CurrentLibraryFolder.IsValid(False, False) Then Exit Sub

        For Each Thumbnail As VeltaNoGraphicalObject In CurrentLibraryFolder.GetAllThumbnails.List
            DrawThumbNail(ThumbnailViewerGraphics, Thumbnail)
        Next

    End Sub
    ''' <summary>
    ''' The frame is inset by 2 on each side, so that the 2-pixel pen stays inside the client area.
    ''' </summary>
    Private Sub DrawFrame(ThumbnailViewerGraphics As Graphics)
        Dim FrameRectangle As New Rectangle
        FrameRectangle.X = 2
        FrameRectangle.Y = 2
        FrameRectangle.Width = Me.Width - 4
        FrameRectangle.Height = Me.Height - 4
        Using TempPen As New Pen(Color.FromArgb(255, 120, 120, 120), 2)
            ThumbnailViewerGraphics.DrawRectangle(TempPen, FrameRectangle)
        End Using
    End Sub
    ''' <summary>
    ''' Painting order matters: the hover fill comes first, then the selected fill or light-mode
    ''' shadow, then the card outline and fill, and finally the object image and label inside a
    ''' margin of 6 pixels. A failure while painting one thumbnail does not stop the others.
    ''' </summary>
    Private Sub DrawThumbNail(ThumbnailViewerGraphics As Graphics, Thumbnail As VeltaNoGraphicalObject)
        Try
            Dim ThumbnailArea As Rectangle = GetThumnailArea(Thumbnail)
            If ThumbnailArea.IsEmpty Then Exit Sub
            ' A fresh item wrapper is built for each paint only to read the selection state of
            ' this object.
            Dim ItemThumnailViewer As New VeltaNoThumbnailViewerItem(Thumbnail, Me)
            ' Both operands of And are evaluated, so the MouseOverThumbnail getter, with its
            ' RefreshObject call, runs for every thumbnail painted.
            If Thumbnail Is MouseOverThumbnail And Not ItemThumnailViewer.Selected Then
                Using TempBrush As New SolidBrush(If(VeltaNoGlobalStuff.Session.DarkMode, Color.FromArgb(255, 135, 135, 135), Color.FromArgb(64, Color.Black)))
                    ThumbnailViewerGraphics.FillRectangle(TempBrush, ThumbnailArea)
                End Using
            End If
            Dim ThumbnailBackgroundPath As GraphicsPath = GetThumbnailBackgroundPath(ThumbnailArea)

            ' A selected card is nudged 2 pixels down and right and drawn over a full-cell
            ' highlight, with no shadow.
            If ItemThumnailViewer.Selected Then
                'Moving down 2 pixels and right 2 px
                Dim MatrixShift As New System.Drawing.Drawing2D.Matrix
                MatrixShift.Translate(2, 2)
                ThumbnailBackgroundPath.Transform(MatrixShift)
                MatrixShift.Dispose()
                Using TempBrush As New SolidBrush(If(VeltaNoGlobalStuff.Session.DarkMode, Color.FromArgb(255, 135, 135, 135), Color.FromArgb(64, Color.Black)))
                    ThumbnailViewerGraphics.FillRectangle(TempBrush, ThumbnailArea)
                End Using
            Else
                If Not VeltaNoGlobalStuff.Session.DarkMode Then
                    ' The light-mode shadow is a copy of the card shifted by 5 pixels and filled
                    ' with a radial fade; it is drawn before the card so the card covers most of
                    ' it.
                    Dim GradiantShadowPath As GraphicsPath = DirectCast(ThumbnailBackgroundPath.Clone, GraphicsPath)
                    Dim GradiantMatrixShift As New Matrix
                    GradiantMatrixShift.Translate(5, 5)
                    GradiantShadowPath.Transform(GradiantMatrixShift)
                    GradiantMatrixShift.Dispose()
                    Dim ShadowBrush As New PathGradientBrush(GradiantShadowPath) With {
                        .CenterColor = Color.FromArgb(255, 78, 78, 78),
                        .SurroundColors = {Color.Transparent},
                        .FocusScales = New PointF(0.8, 0.8)
                    }
                    ThumbnailViewerGraphics.FillPath(ShadowBrush, GradiantShadowPath)
                    GradiantShadowPath.Dispose()
                    ShadowBrush.Dispose()
                End If
            End If
            Using TempPen As New Pen(If(VeltaNoGlobalStuff.Session.DarkMode, Color.FromArgb(255, 230, 230, 230), Color.FromArgb(255, 78, 78, 78)), 1)
                ThumbnailViewerGraphics.DrawPath(TempPen, ThumbnailBackgroundPath)
            End Using
            ' This brush's color is also passed to the object's own drawing as the background it
            ' sits on.
            Dim TempBrush2 As New SolidBrush(VeltaNoGlobalStuff.Session.Environment(True).BackColor)
            ThumbnailViewerGraphics.FillPath(TempBrush2, ThumbnailBackgroundPath)
            Dim BackGroundPathArea As RectangleF = ThumbnailBackgroundPath.GetBounds
            ThumbnailBackgroundPath.Dispose()
            ' The float bounds are converted to whole pixels, then shrunk by 6 on each side: a
            ' 45-pixel card at (5,5) yields an image area of 33 pixels at (11,11).
            Dim GraphicalObjectArea As New Rectangle(BackGroundPathArea.X, BackGroundPathArea.Y, BackGroundPathArea.Width, BackGroundPathArea.Height)
            GraphicalObjectArea.X += 6
            GraphicalObjectArea.Y += 6
            GraphicalObjectArea.Width -= 12
            GraphicalObjectArea.Height -= 12
            Thumbnail.DrawThumbnail(ThumbnailViewerGraphics, GraphicalObjectArea, TempBrush2.Color, Me.Height)
            DrawThumbnailText(ThumbnailViewerGraphics, Thumbnail, GraphicalObjectArea)

        Catch ex As Exception
            ' The object that failed to paint is removed through its own error handler, and
            ' painting continues with the next thumbnail.
            Thumbnail.DeleteObjectAfterError()
            ' let things carry on

        End Try

    End Sub
    Private Sub DrawThumbnailText(ThumbnailViewerGraphics As Graphics, Thumbnail As VeltaNoGraphicalObject, ThumbnailArea As Rectangle)

        ' Labels are drawn only in list mode; tile modes show the image alone and rely on the
        ' hover tooltip for the name.
        If CurrentLibraryFolder.DisplayAsList Then
            Dim ThumbnailName As String = Thumbnail.DisplayedLabel(False)
            Dim ThumbnailNameLength As Single = ThumbnailViewerGraphics.MeasureString(ThumbnailName, ThumbnailFont).Width
            ' The space left for the name is the viewer width minus the image area and a 60-pixel
            ' margin; the text starts 50 scaled pixels right of the image and 10 pixels above its
            ' vertical centre.
            Dim AvailableLength As Integer = Me.Width - ThumbnailArea.Width - 60
            If ThumbnailNameLength > AvailableLength Then ThumbnailName = Me.GetReducedThumbnailtext(ThumbnailViewerGraphics, ThumbnailName, AvailableLength)
            Dim NamePositioin As New Point(ThumbnailArea.X + 50 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio, ThumbnailArea.Height / 2 + ThumbnailArea.Y - 10)
            Using TempBrush As New SolidBrush(If(VeltaNoGlobalStuff.Session.DarkMode, Color.FromArgb(255, 230, 230, 230), Color.FromArgb(255, 78, 78, 78)))
                ThumbnailViewerGraphics.DrawString(ThumbnailName, ThumbnailFont, TempBrush, NamePositioin, ThumbnailStringFormat)
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Nothing or whitespace-only input gives an empty string. Otherwise characters are added one
    ''' at a time and each prefix is measured; the first prefix wider than the limit gets "..."
    ''' appended, so the result still includes the character that overflowed. Text that never
    ''' exceeds the limit is returned whole.
    ''' </summary>
    Private Function GetReducedThumbnailtext(ThumbnailViewerGraphics As Graphics, CurrentFullText As String, ReferencedLength As Integer) As String
        If CurrentFullText Is Nothing OrElse CurrentFullText.Trim = "" Then Return ""
        Dim ReducedText As String = ""
        For Each pChar As Char In CurrentFullText
            ReducedText += pChar
            Dim TextLength As Single = ThumbnailViewerGraphics.MeasureString(ReducedText, ThumbnailFont).Width
            If TextLength > ReferencedLength Then
                ' no need to reduce further string
                ReducedText += "..."
                Return ReducedText
            End If
        Next
        Return ReducedText
    End Function
    Private Sub SetMouseOverThumbnail(MousePosition As Point)
        MouseOverThumbnail = HitTest(MousePosition)
    End Sub
    ''' <summary>
    ''' Returns the first thumbnail, in GetAllThumbnails order, whose area contains the point, or
    ''' Nothing. Each call recomputes the areas, and therefore rewrites the region tops as it goes.
    ''' </summary>
    Public Function HitTest(MousePosition As Point) As VeltaNoGraphicalObject
        Dim HitThumbnail As VeltaNoGraphicalObject = Nothing
        For Each CurrentSmallThumbnail As VeltaNoGraphicalObject In CurrentLibraryFolder.GetAllThumbnails.List
            If GetThumnailArea(CurrentSmallThumbnail).Contains(MousePosition) Then
                HitThumbnail = CurrentSmallThumbnail
                Exit For
            End If
        Next
        Return HitThumbnail
    End Function
    ''' <summary>
    ''' The card is a square sized from the cell height: a 60-pixel cell at (0,0) gives a 45 by 45
    ''' rounded rectangle at (5,5) with radius 5. List rows get the same small square at their left
    ''' edge.
    ''' </summary>
    Private Function GetThumbnailBackgroundPath(ThumbnailArea As Rectangle) As GraphicsPath
        Dim ThumbnailBackgroundArea As Rectangle = ThumbnailArea
        ' shifting both x and y 
        ThumbnailBackgroundArea.X += ThumbnailOffSet
        ThumbnailBackgroundArea.Y += ThumbnailOffSet
        ThumbnailBackgroundArea.Height -= 3 * ThumbnailOffSet
        ThumbnailBackgroundArea.Width = ThumbnailBackgroundArea.Height
        Return VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(ThumbnailBackgroundArea, 5)
    End Function
    ''' <summary>
    ''' Each call drops the current tooltip. Without ExtendedDisplay, it also restarts the 500 ms
    ''' wait, so any real pointer move hides the tooltip until the pointer rests again.
    ''' </summary>
    Private Sub ResetHover(Optional ExtendedDisplay As Boolean = False)
        If ToolTipHelp IsNot Nothing Then
            ToolTipHelp.SetToolTip(Me, "")
            ToolTipHelp.Hide(Me)
            ToolTipHelp.Dispose()
            _ToolTipHelp = Nothing
        End If
        If Not ExtendedDisplay Then
            ToolTipDisplayed = False
            HoverTimer.Stop()
            HoverTimer.Interval = 500
            HoverTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' The description is preferred over the label text, and the tooltip appears 20 pixels above
    ''' the pointer. Once a tooltip is shown, further calls do nothing until ResetHover clears the
    ''' flag.
    ''' </summary>
    Public Sub SetToolTipText(ToolTipText As String, ToolTipDescription As String, MousePosition As Point)
        Dim ToolTipPosition As New Point(MousePosition.X, MousePosition.Y - 20)
        Select Case ToolTipDisplayed
            Case False
                Dim ToolTipString As String
                If ToolTipDescription.Trim <> "" Then
                    ToolTipString = ToolTipDescription
                Else
                    ToolTipString = ToolTipText
                End If
                ResetTooTip()
                ToolTipHelp.ShowAlways = True
                ToolTipHelp.Show(ToolTipString, Me, ToolTipPosition)
            Case True
        End Select
    End Sub
    ''' <summary>
    ''' A new ToolTip is created each time; ResetHover and MouseLeave drop the previous one before
    ''' this runs again.
    ''' </summary>
    Private Sub ResetTooTip()
        _ToolTipHelp = New ToolTip
        ToolTipHelp.InitialDelay = 0
        ToolTipHelp.SetToolTip(Me, "")
    End Sub
    ''' <summary>
    ''' Dragging is disabled in list mode. Otherwise the first captured move marks the viewer as
    ''' captured, and when Reset with the position returns True, the drag-over target is left
    ''' unchanged.
    ''' </summary>
    Private Sub ProcessMouseMoveWithCapture(MousePosition As Point)
        If CurrentLibraryFolder.DisplayAsList Then
            ThumbnailMovingPosition.Reset()
        Else
            ThumnailViewerCaptured = True
            MouseOverPosition = MousePosition
            If ThumbnailMovingPosition.Reset(MouseOverPosition) = True Then
                Exit Sub
            End If

            DraggedOverThumbnail = HitTest(MouseOverPosition)
            Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' The tooltip and the hover timer are owned by this control, so they are released together
    ''' with it.
    ''' </summary>
    Private Sub VeltaNoThumbnailViewer_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If _ToolTipHelp IsNot Nothing Then
            _ToolTipHelp.Dispose()
        End If
        _HoverTimer.Dispose()
    End Sub
    ''' <summary>
    ''' A single click unlocks the thumbnail. Because WinForms raises MouseClick before
    ''' MouseDoubleClick in a double click, the double click leaves it locked.
    ''' </summary>
    Private Sub VeltaNoThumbnailViewer_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        ParentLibraryEditor.ThumbnailLocked = False
    End Sub
    Private Sub VeltaNoThumbnailViewer_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        ParentLibraryEditor.ThumbnailLocked = True
    End Sub
    Private Sub VeltaNoThumbnailViewer_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
    End Sub
    ''' <summary>
    ''' Reports this viewer's container to the form as the control under the mouse.
    ''' </summary>
    Private Sub VeltaNoThumbnailViewer_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        If ParentContainer IsNot Nothing Then
            If ParentContainer.ParentVeltaNoForm IsNot Nothing Then
                ParentContainer.ParentVeltaNoForm.ControlUnderMouse = ParentContainer
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clearing the hover repaints through the setter; the tooltip is hidden and the timer stopped
    ''' so that no late tick shows a tooltip outside the control.
    ''' </summary>
    Private Sub VeltaNoThumbnailViewer_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        MouseOverThumbnail = Nothing
        If ToolTipHelp IsNot Nothing Then
            ToolTipHelp.Hide(Me)
            _ToolTipHelp = Nothing
        End If
        HoverTimer.Stop()
        Invalidate()
    End Sub
    Private Sub VeltaNoThumbnailViewer_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        ' Repeated MouseMove events at the same point are ignored, so they neither restart the
        ' hover wait nor hide the tooltip.
        If e.Location = _PreviousMouseMovePosition Then Exit Sub
        ResetHover()
        _PreviousMouseMovePosition = e.Location

        ' WinForms captures the mouse while a button is held down on the control, so the captured
        ' branch handles drags. The hover target is not updated during a drag.
        If Not Me.Capture Then
            SetMouseOverThumbnail(e.Location)

        Else
            ProcessMouseMoveWithCapture(e.Location)
        End If
    End Sub
    Private Sub VeltaNoThumbnailViewer_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        Try
            ' The right button selects the item under the pointer and opens the ribbon's
            ' contextual menu at the screen cursor position. It clears the drag state a move with
            ' the right button held set, so that no thumbnail move is left for the next click.
            If e.Button = MouseButtons.Right Then
                ThumnailViewerCaptured = False
                ThumbnailMovingPosition.Reset()
                If MouseOverThumbnail IsNot Nothing Then
                    Dim ClickedThumbnailItem As New VeltaNoThumbnailViewerItem(MouseOverThumbnail, Me)
                    ClickedThumbnailItem.Selected = True
                    Invalidate()
                End If
                ParentLibraryEditor.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetContextualMenu.Show(Cursor.Position)
                Exit Sub
            End If
            ' MouseOverThumbnail is updated only when the mouse is not captured, so after a drag
            ' it still refers to the item hovered when the drag began.
            If Not ThumnailViewerCaptured Then
                If MouseOverThumbnail IsNot Nothing Then
                    ' This code below prepares the current thumbnail to be used to create a new item 
                    ' or to define a keyboard shortcut (for managing commands)
                    Dim DefineKeyBoardShortCut As VeltaNoRibbonItem = ParentLibraryEditor.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("DefineKeyBoardShortCut")
                    ' While the keyboard-shortcut command is selected, a click passes the object
                    ' to the form and re-triggers that command, then returns without changing the
                    ' selection.
                    If DefineKeyBoardShortCut IsNot Nothing Then
                        If DefineKeyBoardShortCut.Status = VeltaNoRibbonItem.Statuses.Selected Then
                            If DefineKeyBoardShortCut Is Me Then
                            Else
                                ' use of message to send object
                                Dim CurrentThumbnailToAdd As New VeltaNoThumbnailViewerItem(MouseOverThumbnail, Me)
                                ParentLibraryEditor.ParentVeltaNoForm.ShowMessage(CurrentThumbnailToAdd.SourceGraphicalObject, ParentLibraryEditor.ParentVeltaNoUI)
                                DefineKeyBoardShortCut.IconOrMenuClicked()
                                Exit Sub
                            End If
                        End If
                    End If

                    Dim CurrentThumbnailItem As New VeltaNoThumbnailViewerItem(MouseOverThumbnail, Me)
                    ' A locked thumbnail keeps the form out of its idle reset, but the previous
                    ' selection is still cleared and replaced.
                    If Not ParentLibraryEditor.ThumbnailLocked Then ParentLibraryEditor.ParentVeltaNoForm.SetToIdle(False, True)
                    ParentLibraryEditor.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
                    CurrentThumbnailItem.Selected = True
                Else
                    ParentLibraryEditor.ParentVeltaNoForm.SetToIdle(False, True)
                    ParentLibraryEditor.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
                    CurrentLibraryFolder.Selected = True
                End If
            Else
                ' The move runs between the session's open and close calls for the same function
                ' name; these calls bracket it as one user action.
                VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("ExecuteMoveThumbnail", True)
                ThumbnailMovingPosition.ExecuteMoveThumbnail()
                VeltaNoGlobalStuff.Session.CloseUserFunctionCall("ExecuteMoveThumbnail", False)
                If MouseOverThumbnail IsNot Nothing Then
                    Dim CurrentItemSelection As New VeltaNoThumbnailViewerItem(MouseOverThumbnail, Me)
                    CurrentItemSelection.Selected = True
                End If
            End If
            ' Every path that reaches this point ends with no capture flag and no pending drop
            ' position, then repaints.
            ThumnailViewerCaptured = False
            ThumbnailMovingPosition.Reset()
            Invalidate()
            Exit Sub

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The drop-position line is drawn after the thumbnails so that it stays on top of them.
    ''' </summary>
    Private Sub VeltaNoThumbnailViewer_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If ParentLibraryEditor.SuspendRefresh Then Exit Sub
        Draw(e.Graphics)
        ThumbnailMovingPosition.DrawPositionLine(e.Graphics)
    End Sub
    ''' <summary>
    ''' Re-resolving the container on each parent change also moves the WithEvents size subscription
    ''' to the new container.
    ''' </summary>
    Private Sub VeltaNoThumbnailViewer_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
        _ParentContainer = VeltaNoControlDisplayTools.GetVeltaNoContainer(Me)

    End Sub
    ''' <summary>
    ''' The viewer width follows the container's displayed width whenever the container is resized.
    ''' </summary>
    Private Sub _ParentContainer_SizeChanged(sender As Object, e As EventArgs) Handles _ParentContainer.SizeChanged
        Me.Width = ParentContainer.DisplayedWidth
    End Sub

    ''' <summary>
    ''' The first tick, after a 500 ms rest, shows the tooltip and re-arms the timer for 1500 ms;
    ''' the second tick finds the flag set, shows nothing and stops. Any exception while building
    ''' the text is swallowed, and the flag still advances.
    ''' </summary>
    Private Sub _HoverTimer_Tick(sender As Object, e As EventArgs) Handles _HoverTimer.Tick
        HoverTimer.Stop()
        If MouseOverThumbnail Is Nothing Then
            Exit Sub
        End If
        Try
            Dim TooltipString As String = MouseOverThumbnail.DisplayedLabel(False)
            Dim KeyBoardShortCut As String = ParentLibraryEditor.ParentVeltaNoForm.GetShortCutLabelForGraphicalObject(MouseOverThumbnail, False)
            If KeyBoardShortCut IsNot Nothing Then
                ' A non-blank keyboard shortcut label is appended to the name after a space.
                If KeyBoardShortCut.Trim <> "" Then TooltipString = TooltipString & " " & KeyBoardShortCut
            End If

            SetToolTipText(TooltipString, MouseOverThumbnail.[Class].GetPropertyDefinitionByName("Description", True).GetValue(MouseOverThumbnail, True), PreviousMouseMovePosition)
        Catch ex As Exception

        End Try

        If ToolTipDisplayed Then
            HoverTimer.Stop()
        Else
            ToolTipDisplayed = True
            HoverTimer.Interval = 1500
            HoverTimer.Start()
        End If
    End Sub


End Class
