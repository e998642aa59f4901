' Draws, measures and hit-tests the header cell at the left end of one grid row: object icon,
' optional check box, label, the sub-row and fields arrows and, on the root row of an option tree
' view, a close button. Every position is derived from ParentRow, its ParentQuery and the
' ParentTreeView, and Left, Top, Width and Height are cached until ResetPositions clears them.
' Horizontal offsets chain from DeltaVeltaNoIcon through DeltaCheckBox and DeltaExpandFieldsIcon
' to DeltaDisplayedLabel. Width flows from ResetRowHeaderWidth, which measures the label, to the
' Width setter, then to RecalculateRowHeadersWidth, which writes the query-wide maximum back into
' ParentQuery.RowHeaderWidth for the Width getter to read. Draw paints onto unscrolled coordinates
' shifted up by VerticalOffSet, and SubHitTest turns mouse actions into expand, check, select or
' close commands.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

''' <summary>
''' Members that say Implements IVeltaNoUIItem are accepted only because IVeltaNoTreeViewItem brings
''' that interface in, so both contracts are met by this one class.
''' </summary>
Public Class VeltaNoGridRowHeader
    Implements IVeltaNoTreeViewItem

    ''' <summary>
    ''' The constructor runs in a fixed order. ParentRow is stored first because GetVeltaNoIcon and
    ''' ResetRowHeaderWidth read it. _InCreation stays True through ResetRowHeaderWidth, so the
    ''' width pass does not call ResetDisplay on the tree view while the row is still being built.
    ''' </summary>
    Public Sub New(ParentRow As VeltaNoGridRow, ByVal ForRootRow As Boolean)
        _ParentRow = ParentRow
        _VeltaNoIcon = GetVeltaNoIcon()
        ' Seeds the backing rectangle at 16 by 16; the VeltaNoObjectIconArea getter sets the same
        ' size on every read, and DeltaExpandFieldsIcon takes its Width from there.
        _VeltaNoObjectIconArea.Width = 16
        _VeltaNoObjectIconArea.Height = 16
        ResetRowHeaderWidth(ForRootRow)
        _InCreation = False
    End Sub

    ''' <summary>
    ''' Starts True so the first RecalculateRowHeadersWidth pass, run from the constructor, skips
    ''' ResetDisplay on the tree view.
    ''' </summary>
    Private _InCreation As Boolean = True
    Private ReadOnly Property InCreation As Boolean
        Get
            Return _InCreation
        End Get
    End Property

    Private _ParentRow As VeltaNoGridRow
    Public ReadOnly Property ParentRow As VeltaNoGridRow
        Get
            Return _ParentRow
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing once Remove has cleared _ParentRow, which is why Cut, Copy, Paste and
    ''' Refresh test it before use.
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoObject As VeltaNoObject Implements IVeltaNoUIItem.SourceVeltaNoObject
        Get
            If _ParentRow IsNot Nothing Then
                Return _ParentRow.SourceVeltaNoObject
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' -1 marks "not yet computed"; a real offset is never negative because it is built from a row
    ''' height.
    ''' </summary>
    Private _DeltaVeltaNoIcon As Integer = -1
    Public ReadOnly Property DeltaVeltaNoIcon As Integer
        Get
            ' Rows tied to an associated parent column use a fixed 5-pixel offset that is not
            ' cached; other rows put the icon at 1.25 times the row height, computed once. For
            ' Height 20 that is 20 + CInt(5.0) = 25; for Height 18 it is 18 + 4 = 22, because CInt
            ' rounds 4.5 to the even 4.
            Select Case True
                Case ParentRow.ParentQuery.AssociatedParentColumn IsNot Nothing
                    Return 5
                Case Else
                    If _DeltaVeltaNoIcon < 0 Then
                        _DeltaVeltaNoIcon = ParentRow.Height + CInt(0.25 * ParentRow.Height)
                    End If
                    Return _DeltaVeltaNoIcon
            End Select
        End Get
    End Property

    Public ReadOnly Property DeltaCheckBox As Integer
        Get
            ' Sits 18 pixels, scaled by the Windows text scaling ratio, right of the icon offset.
            ' With an icon offset of 25 and a ratio of 1.25, 18 × 1.25 = 22.5 rounds to 22, giving
            ' 47.
            Return DeltaVeltaNoIcon + CInt(18 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
        End Get
    End Property

    Private _DeltaExpandFieldsIcon As Integer = -1
    Public ReadOnly Property DeltaExpandFieldsIcon As Integer
        Get
            ' The cache is cleared by ResetPositions, so a change of check-box state or query
            ' association is picked up only after that call.
            If _DeltaExpandFieldsIcon < 0 Then
                Select Case True
                    ' Column-associated rows place the arrow at 16, the fixed width of
                    ' VeltaNoObjectIconArea; reading that property also reads Left, Top and
                    ' DeltaVeltaNoIcon.
                    Case ParentRow.ParentQuery.AssociatedParentColumn IsNot Nothing
                        _DeltaExpandFieldsIcon = VeltaNoObjectIconArea.Width
                    ' Without a check box the arrow takes the check box slot; otherwise it moves
                    ' one more scaled 18 pixels right. With ratio 1.0 and icon offset 25, the
                    ' check box sits at 43 and the arrow at 61.
                    Case ParentRow.SourceVeltaNoObject.CheckBoxValue = VeltaNoObject.CheckBoxValues.NoCheckBox
                        _DeltaExpandFieldsIcon = DeltaCheckBox
                    Case Else
                        _DeltaExpandFieldsIcon = DeltaCheckBox + CInt(18 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
                End Select
            End If
            Return _DeltaExpandFieldsIcon
        End Get
    End Property

    Private _DeltaDisplayedLabel As Integer
    Public ReadOnly Property DeltaDisplayedLabel As Integer
        Get
            ' The label starts a further scaled 8 pixels right of the fields arrow; with the
            ' numbers above and ratio 1.0 that is 69.
            Return DeltaExpandFieldsIcon + CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
        End Get
    End Property

    Private _LeftCalculated As Boolean = False
    Private _CalculatedLeft As Integer
    Public ReadOnly Property Left As Integer Implements IVeltaNoTreeViewItem.Left
        Get
            ' Once cached, the value stays until ResetPositions clears the flag, even if the row
            ' moves; FreezeCalculatedPositions can also set the flag without computing anything.
            If _LeftCalculated Then
                Return _CalculatedLeft
            End If

            Dim Value As Integer = ParentRow.Left
            _CalculatedLeft = Value
            _LeftCalculated = True
            Return Value
        End Get
    End Property
    Private _TopCalculated As Boolean = False
    Private _CalculatedTop As Integer
    Public ReadOnly Property Top As Integer Implements IVeltaNoTreeViewItem.Top
        Get
            If _TopCalculated Then
                Return _CalculatedTop
            End If
            Dim Value As Integer = ParentRow.Top
            _CalculatedTop = Value
            _TopCalculated = True
            Return Value
        End Get
    End Property
    ''' <summary>
    ''' Read live from the row each time, unlike Top, so it is unaffected by the position caches.
    ''' </summary>
    Public ReadOnly Property Bottom As Integer Implements IVeltaNoTreeViewItem.Bottom
        Get
            Return ParentRow.Top + ParentRow.Height
        End Get
    End Property

    ''' <summary>
    ''' The width this header alone needs, as last passed to the Width setter;
    ''' RecalculateRowHeadersWidth compares it across all rows of the query.
    ''' </summary>
    Private _MinimalRequiredWidth As Integer
    Public ReadOnly Property MinimalRequiredWidth As Integer
        Get
            Return _MinimalRequiredWidth
        End Get
    End Property

    Private _WidthCalculated As Boolean = False
    Private _CalculatedWidth As Integer
    Public Property Width As Integer Implements IVeltaNoTreeViewItem.Width
        Get
            ' The root row of an option tree view spans the container's displayed width less 2
            ' pixels; this bypasses both the cache and the query-wide width.
            If ParentRow IsNot Nothing AndAlso ParentRow.IsRootRow AndAlso ParentRow.ParentQuery IsNot Nothing AndAlso ParentRow.ParentQuery.ParentTreeView.IsOptionTreeView Then
                Return ParentRow.ParentQuery.ParentTreeView.ParentVeltaNoContainer.DisplayedWidth - 2
            End If
            If _WidthCalculated Then
                Return _CalculatedWidth
            End If
            Dim Value As Integer
            ' Headers of a query share ParentQuery.RowHeaderWidth so their right edges line up;
            ' the short-label branch would instead end the header at the right edge of the first
            ' row of the first child query.
            Select Case ParentRow.ParentQuery.RowDisplayType
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
                    If DisplayShortLabel Then
                        Value = ParentRow.ExecutedQueries(0).Rows(0).RowHeader.Right - Left
                    Else
                        Value = ParentRow.ParentQuery.RowHeaderWidth
                    End If
                Case Else
                    Value = ParentRow.ParentQuery.RowHeaderWidth
            End Select
            _CalculatedWidth = Value
            _WidthCalculated = True
            Return Value
        End Get
        Set(ByVal value As Integer)
            ' The assigned value is stored as a minimum requirement, not as the displayed width.
            ' Positions are reset on the tree view first, then the query-wide maximum is
            ' recomputed, so the getter's cached width is replaced by the new shared value.
            _MinimalRequiredWidth = value
            ParentRow.ParentQuery.ParentTreeView.ResetPositions()
            RecalculateRowHeadersWidth()
        End Set
    End Property

    Private ReadOnly Property DisplayShortLabel As Boolean
        Get
            ' Fixed at False, so DisplayedLabel, Width and SetGridToolTip all take their
            ' full-label paths.
            Return False
        End Get
    End Property

    Private _HeightCalculated As Boolean = False
    Private _CalculatedHeight As Integer
    ''' <summary>
    ''' Private and cached like Left; writes through the interface setter are ignored and the value
    ''' always comes from ParentRow.Height.
    ''' </summary>
    Private Property Height As Integer Implements IVeltaNoTreeViewItem.Height
        Get
            If _HeightCalculated Then
                Return _CalculatedHeight
            End If
            Dim Value As Integer = ParentRow.Height
            _CalculatedHeight = Value
            _HeightCalculated = True
            Return Value
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public ReadOnly Property Right As Integer Implements IVeltaNoTreeViewItem.Right
        Get
            ' Built from the cached Left and Width, so it goes stale under the same conditions
            ' they do.
            Return Left + Width
        End Get
    End Property

    Private _ExpandIconArea As Rectangle
    Public ReadOnly Property ExpandIconArea As Rectangle
        Get
            ' The arrow is indented by half the row height and sits 6 pixels below Top, in
            ' unscrolled coordinates.
            _ExpandIconArea.X = Left + ParentRow.HalfHeight
            _ExpandIconArea.Y = Top + 6
            Select Case True
                Case ParentRow.ParentQuery.AssociatedParentColumn IsNot Nothing
                    ' A zero width makes Rectangle.Contains return False, so SetMouseOverIcon
                    ' never marks the arrow as hovered on column-associated rows.
                    _ExpandIconArea.Width = 0
                Case Else
                    _ExpandIconArea.Width = ParentRow.ParentQuery.ParentTreeView.ExpandIconSize.Width
            End Select
            _ExpandIconArea.Height = ParentRow.ParentQuery.ParentTreeView.ExpandIconSize.Height
            Return _ExpandIconArea
        End Get
    End Property

    Private _VeltaNoObjectIconArea As New Rectangle
    Private ReadOnly Property VeltaNoObjectIconArea As Rectangle
        Get
            ' Rebuilt on every read from the current Left, Top and icon offset, at a fixed 16 by
            ' 16 size.
            _VeltaNoObjectIconArea.X = Left + DeltaVeltaNoIcon
            _VeltaNoObjectIconArea.Y = Top + 2
            _VeltaNoObjectIconArea.Width = 16
            _VeltaNoObjectIconArea.Height = 16
            Return _VeltaNoObjectIconArea
        End Get
    End Property

    Private _DisplayedLabelArea As Rectangle
    Private ReadOnly Property DisplayedLabelArea As Rectangle
        Get
            _DisplayedLabelArea.X = Left + DeltaDisplayedLabel
            _DisplayedLabelArea.Y = Top + 2
            ' The width is the text size last stored by ResetDisplayedLabelSize, so it is zero
            ' until that method has run.
            _DisplayedLabelArea.Width = _DisplayedLabelTextSize.Width
            _DisplayedLabelArea.Height = ParentRow.Height - 2
            Return _DisplayedLabelArea
        End Get
    End Property

    Public ReadOnly Property DisplayType As VeltaNoGridRowExecutedQuery.RowDisplayTypes
        Get
            ' Falls back to TreeViewNode when the row has no query.
            If ParentRow.ParentQuery Is Nothing Then
                Return VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
            Else
                Return ParentRow.ParentQuery.RowDisplayType
            End If
        End Get
    End Property

    Private _CheckBoxIconArea As Rectangle
    Private ReadOnly Property CheckBoxIconArea As Rectangle
        Get
            _CheckBoxIconArea.X = Left + DeltaCheckBox
            _CheckBoxIconArea.Y = Top + 4
            _CheckBoxIconArea.Width = 16
            ' The area is square and sized to the shared "CheckBox" icon; with no check box both
            ' width and height become 0.
            Select Case ParentRow.SourceVeltaNoObject.CheckBoxValue
                Case VeltaNoObject.CheckBoxValues.NoCheckBox
                    _CheckBoxIconArea.Width = 0
                Case Else
                    _CheckBoxIconArea.Width = VeltaNoForm.UIIcons("CheckBox").Width
            End Select
            _CheckBoxIconArea.Height = _CheckBoxIconArea.Width
            Return _CheckBoxIconArea
        End Get
    End Property

    Private _ExpandFieldsIconArea As Rectangle
    Private ReadOnly Property ExpandFieldsIconArea As Rectangle
        Get
            _ExpandFieldsIconArea.X = Left + DeltaExpandFieldsIcon
            _ExpandFieldsIconArea.Y = Top + 6
            ' Only TreeViewNode rows get a 10 by 10 fields arrow; other display types get an empty
            ' area that Contains never matches.
            Select Case DisplayType
                Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
                    _ExpandFieldsIconArea.Width = 10
                Case Else
                    _ExpandFieldsIconArea.Width = 0
            End Select
            _ExpandFieldsIconArea.Height = _ExpandFieldsIconArea.Width
            Return _ExpandFieldsIconArea
        End Get
    End Property

    Public Property Selected As Boolean Implements IVeltaNoUIItem.Selected
        Get
            ' Selection belongs to the row; the setter ignores its value.
            Return ParentRow.Selected
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public ReadOnly Property SelectedIndirect As Boolean Implements IVeltaNoUIItem.SelectedIndirect
        Get
            If GetView Is Nothing Then Return False
            ' True when any other selected item of the same view shows the same source object, so
            ' a header can reflect a selection made elsewhere; False when there is no view.
            For Each Item In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                If Item IsNot Me And Item.SourceVeltaNoObject Is SourceVeltaNoObject Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Private _SelectedBackColor As Color = Color.DarkGray
    Public Property SelectedBackColor As Color Implements IVeltaNoTreeViewItem.SelectedBackColor
        Get
            Return _SelectedBackColor
        End Get
        Set(ByVal value As Color)
            _SelectedBackColor = value
        End Set
    End Property

    Private _MouseOver As Boolean
    Public Property MouseOver As Boolean Implements IVeltaNoUIItem.MouseOver
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            ' Registers this header as the tree view's hovered item on every assignment, including
            ' False; BackColor relies on that reference to pick the hover color.
            ParentRow.ParentQuery.ParentTreeView.MouseOverItem = Me
            _MouseOver = value
        End Set
    End Property

    Private _IndirectMouseOver As Boolean
    Public Property IndirectMouseOver As Boolean Implements IVeltaNoUIItem.IndirectMouseOver
        Get
            Return _IndirectMouseOver
        End Get
        Set(ByVal value As Boolean)
            ' The view is invalidated only on an actual change, so repeated assignments of the
            ' same value do not repaint.
            If value <> _IndirectMouseOver Then
                _IndirectMouseOver = value
                GetView.Invalidate()
            End If
        End Set
    End Property

    Private _MouseOverBackColor As Color = Color.LightGray
    Public Property MouseOverBackColor As Color Implements IVeltaNoTreeViewItem.MouseOverBackColor
        Get
            Return _MouseOverBackColor
        End Get
        Set(ByVal value As Color)
            _MouseOverBackColor = value
        End Set
    End Property

    Public ReadOnly Property DisplayedArea As Rectangle
        Get
            ' In unscrolled coordinates; every drawing routine subtracts VerticalOffSet itself.
            Return New Rectangle With {.X = Left, _
                                       .Y = Top, _
                                       .Width = Width, _
                                       .Height = Height}
        End Get
    End Property

    ''' <summary>
    ''' Each header owns its Font instance; Remove disposes it.
    ''' </summary>
    Private _Font As Font = New Font("Arial", 9)
    Public Property Font As Font
        Get
            Return _Font
        End Get
        Set(ByVal value As Font)
            _Font = value
        End Set
    End Property

    Public ReadOnly Property ItemRegion As Region Implements IVeltaNoTreeViewItem.ItemRegion
        Get
            ' An invalid source object yields an empty Region, so it takes no area for painting or
            ' hit-testing.
            If Not ParentRow.SourceVeltaNoObject.IsValid(False, False) Then Return New Region()
            Return VeltaNoControlDisplayTools.GetGridItemRegion(Me)
        End Get
    End Property

    Public ReadOnly Property SelectableArea As Rectangle Implements IVeltaNoTreeViewItem.SelectableArea
        Get
            Return DisplayedArea
        End Get
    End Property

    Public ReadOnly Property HighlightedArea As Rectangle Implements IVeltaNoTreeViewItem.HighlightedArea
        Get
            Return DisplayedArea
        End Get
    End Property

    Private _VeltaNoIcon As Image
    Private ReadOnly Property VeltaNoIcon As Image
        Get
            ' Refresh sets the field to Nothing, so the next read rebuilds the icon from the
            ' current tree view row height.
            If _VeltaNoIcon Is Nothing Then
                _VeltaNoIcon = GetVeltaNoIcon()
            End If
            Return _VeltaNoIcon
        End Get
    End Property


    Private ReadOnly Property BackColor(Optional ByVal ForSelection As Boolean = False) As Color
        Get
            ' Precedence: a selected row wins, then this header being the hovered item, both only
            ' when ForSelection is set; otherwise an option tree view root row uses the row's
            ' hover color and every other row the tree view background.
            If ForSelection And ParentRow.Selected Then
                Return ParentRow.SelectedBackColor
            ElseIf ForSelection And ParentRow.ParentQuery.ParentTreeView.MouseOverItem Is Me Then
                Return ParentRow.MouseOverBackColor
            Else
                If ParentRow.ParentQuery.ParentTreeView.IsOptionTreeView AndAlso ParentRow.IsRootRow Then
                    Return ParentRow.MouseOverBackColor
                Else
                    Return ParentRow.ParentQuery.ParentTreeView.BackColor
                End If
            End If

        End Get
    End Property

    Private ReadOnly Property CanExpandFields As Boolean
        Get
            ' Only TreeViewNode rows have an expandable fields area.
            If ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
                Return True
            End If
            Return False
        End Get
    End Property

    Private ReadOnly Property RowBorderPath As System.Drawing.Drawing2D.GraphicsPath
        Get
            ' Builds a capsule: a half circle of diameter Height on the left, swept from 90°
            ' through 180° down to 270°, another on the right from 270° back to 90°, joined by
            ' CloseFigure. For Left 0, Top 0, Height 20 and Width 200 the arc boxes are (0, 1, 20,
            ' 18) and (180, 1, 20, 18). Callers own and dispose the returned path.
            RowBorderPath = New System.Drawing.Drawing2D.GraphicsPath
            Dim Arc As Rectangle
            Arc.X = Left
            Arc.Y = Top + 1
            Arc.Width = Height
            Arc.Height = Height - 2
            RowBorderPath.AddArc(Arc, 90, 180)
            Arc.X = Right - Height
            RowBorderPath.AddArc(Arc, 270, 180)
            RowBorderPath.CloseFigure()
        End Get
    End Property

    Private ReadOnly Property ConfigurationOrSystemIconArea As Rectangle
        Get
            Dim Area As Rectangle
            ' Vertical centring gap for the icon; the Double from / is rounded to even when
            ' stored, so (20 - 15) / 2 = 2.5 becomes 2.
            Dim MarginDelta As Integer = (Height - VeltaNoIcon.Height) / 2
            Area.X = Left + DeltaVeltaNoIcon
            ' A 4 by 4 area at the icon's lower-left corner. For a 20-pixel row and a 16-pixel
            ' icon, MarginDelta is 2 and Y is Top + 16 - 2 + 2 = Top + 16.
            Area.Y = Top + VeltaNoIcon.Height - 2 + MarginDelta
            Area.Width = 4
            Area.Height = 4
            Return Area
        End Get
    End Property

    Public ReadOnly Property GetView As IVeltaNoView Implements IVeltaNoUIItem.GetView
        Get
            Return ParentRow.ParentQuery.ParentTreeView.GetView
        End Get
    End Property

    Public ReadOnly Property GraphicsOwnerControl As Control Implements IVeltaNoUIItem.GraphicsOwnerControl
        Get
            Return Me.ParentRow.ParentQuery.ParentTreeView
        End Get
    End Property

    Public ReadOnly Property InducedParenthoodLevel As Integer Implements IVeltaNoUIItem.InducedParenthoodLevel
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get


            ' A header detached from its row, query or tree view shows an empty label.
            If ParentRow Is Nothing OrElse ParentRow.ParentQuery Is Nothing OrElse _
                ParentRow.ParentQuery.ParentTreeView Is Nothing Then Return ""

            Dim _DisplayedLabel As String = ""

            Select Case True
                ' Shows the 1-based position in the query, so the row at index 0 shows "1".
                Case ParentRow.ParentQuery.ShowIndexAsRowValue
                    _DisplayedLabel = (ParentRow.ParentQuery.Rows.IndexOf(ParentRow) + 1).ToString
                Case DisplayShortLabel
                    _DisplayedLabel = GetShortenedLabel()
                Case Else
                    Dim ParentObject As VeltaNoObject = Nothing
                    If ParentRow.ParentQuery.ParentRow IsNot Nothing Then
                        ParentObject = ParentRow.ParentQuery.ParentRow.SourceVeltaNoObject
                    End If
                    ' The label is built with the source object of the row that owns this row's
                    ' query as context, or Nothing at the top level.
                    _DisplayedLabel = ParentRow.SourceVeltaNoObject.DisplayedLabelV2(ParentObject, True, "-")
            End Select
            ' Only CR LF pairs are flattened, so "A" & vbCrLf & "B" becomes "A | B"; a lone line
            ' feed stays as it is.
            Return _DisplayedLabel.Replace(Chr(13) & Chr(10), " | ")

        End Get
    End Property

    Private ReadOnly Property CloseButtonArea As Rectangle
        Get
            Dim DisplayedArea As Rectangle = Me.DisplayedArea
            ' A 15 by 15 square 20 pixels in from the right edge and 2 below the top, unscrolled;
            ' for a header whose Right is 300 it spans X 280 to 295.
            Dim ButtonArea As New Rectangle With {.X = DisplayedArea.Right - 20,
                                                  .Y = DisplayedArea.Top + 2,
                                                  .Width = 15,
                                                  .Height = 15}
            Return ButtonArea

        End Get
    End Property
    Private ReadOnly Property CloseButtonXPath As System.Drawing.Drawing2D.GraphicsPath
        Get
            Dim CloseCrossMargin As Integer = 3
            Dim CloseButtonArea As Rectangle = Me.CloseButtonArea
            ' Shifted into scrolled coordinates before building the cross.
            CloseButtonArea.Y -= ParentRow.ParentQuery.ParentTreeView.VerticalOffSet
            Dim CloseCrossTopLeft As System.Drawing.Point = New Point(CloseButtonArea.Left + CloseCrossMargin, CloseButtonArea.Top + CloseCrossMargin)
            Dim CloseCrossBottomRight As System.Drawing.Point = New Point(CloseButtonArea.Right - CloseCrossMargin, CloseButtonArea.Bottom - CloseCrossMargin)
            Dim CloseCrossTopRight As System.Drawing.Point = New Point(CloseButtonArea.Right - CloseCrossMargin, CloseButtonArea.Top + CloseCrossMargin)
            Dim CloseCrossBottomLeft As System.Drawing.Point = New Point(CloseButtonArea.Left + CloseCrossMargin, CloseButtonArea.Bottom - CloseCrossMargin)

            ' StartFigure separates the two diagonals so they are stroked as two lines, not one
            ' joined path. For the area (280, 2, 15, 15) with no scroll they run from (283, 5) to
            ' (292, 14) and from (292, 5) to (283, 14).
            Dim CloseXPath As New Drawing2D.GraphicsPath
            CloseXPath.AddLine(CloseCrossTopLeft, CloseCrossBottomRight)
            CloseXPath.StartFigure()
            CloseXPath.AddLine(CloseCrossTopRight, CloseCrossBottomLeft)

            Return CloseXPath
        End Get
    End Property

    Private ReadOnly Property CloseButtonDotPath As System.Drawing.Drawing2D.GraphicsPath
        Get
            Dim CloseCrossDotPath As New Drawing2D.GraphicsPath
            Dim CloseButtonArea As Rectangle = Me.CloseButtonArea
            CloseButtonArea.Y -= ParentRow.ParentQuery.ParentTreeView.VerticalOffSet
            ' The disc drawn behind the cross while the pointer is over the close button.
            CloseCrossDotPath.AddEllipse(CloseButtonArea)
            Return CloseCrossDotPath
        End Get
    End Property
    Private _MouseOverCloseButton As Boolean
    Public Property MouseOverCloseButton As Boolean
        Get
            ' Reports False whenever the header shows no close button, whatever the stored flag
            ' says.
            If ShouldDrawCloseButton() Then
                Return _MouseOverCloseButton
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Repaints the whole tree view only when the flag changes and the button is actually
            ' shown.
            If _MouseOverCloseButton <> value Then
                _MouseOverCloseButton = value
                If ShouldDrawCloseButton() Then
                    ParentRow.ParentQuery.ParentTreeView.Invalidate()
                End If
            End If
        End Set
    End Property

    Public Sub DrawSelected(GridGraphics As Graphics, BackColor As Color, Optional ByVal Delta As Point = Nothing) Implements IVeltaNoUIItem.DrawSelected

    End Sub

    Public Function Draw(GridGraphics As Graphics, Optional ByVal ForSelection As Boolean = False, Optional ByVal RefreshObject As Boolean = False) As Graphics
        ' The tree view can veto the repaint, in which case the caller's Graphics comes back
        ' untouched.
        If Not ParentRow.ParentQuery.ParentTreeView.ShouldResetDisplay(True) Then Return GridGraphics
        Dim ForceDispose As Boolean = False
        Dim CurrentBitmap As Bitmap = Nothing
        ' With no Graphics supplied, the header paints straight into the tree view's background
        ' image with a Graphics it creates and therefore disposes below.
        If GridGraphics Is Nothing Then
            ForceDispose = True
            GridGraphics = Graphics.FromImage(ParentRow.ParentQuery.ParentTreeView.BackgroundImage)
            GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        End If
        ' The background goes first because every later call paints over it; the cut overlay comes
        ' last so it dims everything already drawn.
        DrawBackGround(GridGraphics, ForSelection)
        DrawVeltaNoIcon(GridGraphics)
        DrawCheckBox(GridGraphics)
        DrawDisplayedLabel(GridGraphics)
        DrawConfigurationIcon(GridGraphics)
        DrawSystemIcon(GridGraphics)
        DrawMultiUserIcon(GridGraphics)
        DrawCloseButton(GridGraphics)

        ' Arrows appear only on tree-node rows that are not tied to an associated parent column.
        If ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode And ParentRow.ParentQuery.AssociatedParentColumn Is Nothing Then
            DrawExpandIcon(GridGraphics, ForSelection)
            If CanExpandFields Then
                DrawExpandFieldsIcon(GridGraphics, ForSelection)
            End If
        End If
        ' The header is dimmed when its source object is in the clipboard and the clipboard holds
        ' a cut rather than a copy.
        If VeltaNoGlobalStuff.Session.ClipBoard.CopiedObjets.CopiedSourceObjects.Contains(SourceVeltaNoObject) And VeltaNoGlobalStuff.Session.ClipBoard.ForCut Then
            DrawCut(GridGraphics)
        End If

        If ForceDispose Then
            ' After drawing into the background image the header region is invalidated and Update
            ' forces the repaint at once; Nothing is returned because the Graphics has been
            ' disposed.
            ParentRow.ParentQuery.ParentTreeView.Invalidate(VeltaNoControlDisplayTools.GetGridItemRegion(Me))
            ParentRow.ParentQuery.ParentTreeView.Update()
            GridGraphics.Dispose()
            Return Nothing
        Else
            Return GridGraphics
        End If
    End Function

    Private Sub DrawBackGround(GridGraphics As Graphics, Optional ByVal ForSelection As Boolean = False)
        Dim BackGroundBrush As SolidBrush
        Select Case True
            Case ForSelection
                BackGroundBrush = New SolidBrush(BackColor(ForSelection))
            ' Rows tied to a parent or child column get a fixed grey, darker in dark mode, instead
            ' of the tree view's back color, unless drawn for selection.
            Case ParentRow.ParentQuery.AssociatedParentColumn IsNot Nothing OrElse ParentRow.ParentQuery.AssociatedChildColumn IsNot Nothing
                Select Case VeltaNoGlobalStuff.Session.DarkMode
                    Case True
                        BackGroundBrush = New SolidBrush(Color.FromArgb(255, 100, 100, 100))
                    Case False
                        BackGroundBrush = New SolidBrush(Color.FromArgb(255, 220, 220, 220))
                End Select
            Case Else
                BackGroundBrush = New SolidBrush(BackColor(ForSelection))
        End Select
        ' The brush is created per call and disposed right after filling.
        DrawFilledBackGround(GridGraphics, BackGroundBrush, True)
        BackGroundBrush.Dispose()
    End Sub

    Private Sub DrawFilledBackGround(GridGraphics As Graphics, BackGroundBrush As SolidBrush, Fill As Boolean)
        GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' The row supplies its border path in unscrolled coordinates; the matrix moves it up by
        ' VerticalOffSet before painting.
        Using pth As Drawing2D.GraphicsPath = ParentRow.GetRowBorderPath()

            Using m As New Drawing2D.Matrix
                m.Translate(0, -ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
                pth.Transform(m)
            End Using

            ' True fills the shape; any other value strokes its outline with a 1-pixel pen made
            ' from the same brush.
            Select Case Fill
                Case True
                    GridGraphics.FillPath(BackGroundBrush, pth)
                Case Else
                    Using TmpPen As New Pen(BackGroundBrush, 1)
                        GridGraphics.DrawPath(TmpPen, pth)
                    End Using
            End Select
        End Using
    End Sub

    Public Sub DrawCut(GridGraphics As Graphics)
        ' The tree view background at alpha 128, laid over the whole header, washes it out by
        ' half.
        Dim CutColor As Color = Color.FromArgb(128, ParentRow.ParentQuery.ParentTreeView.BackColor.R, ParentRow.ParentQuery.ParentTreeView.BackColor.G, ParentRow.ParentQuery.ParentTreeView.BackColor.B)
        Dim SemiTransparentBrush As New SolidBrush(CutColor)
        Dim SemiTransparentRectangle As New Rectangle
        SemiTransparentRectangle = DisplayedArea
        SemiTransparentRectangle.Y -= ParentRow.ParentQuery.ParentTreeView.VerticalOffSet
        GridGraphics.FillRectangle(SemiTransparentBrush, SemiTransparentRectangle)
        SemiTransparentBrush.Dispose()
    End Sub

    Private Sub DrawExpandIcon(GridGraphics As Graphics, ForSelection As Boolean)
        ' Rows without children draw no sub-row arrow.
        If Not ParentRow.HasChildren Then Return
        Dim Highlighted As Boolean = False
        ' Highlighting needs three things at once: the tree view marks this header as the hovered
        ' arrow and as the hovered item, and the draw is for selection.
        If ParentRow.ParentQuery.ParentTreeView.MouseOverExpandeRowIcon Is Me And ParentRow.ParentQuery.ParentTreeView.MouseOverItem Is Me And ForSelection Then
            Highlighted = True
        End If
        Dim IconImage As System.Drawing.Image = Nothing
        Select Case ParentRow.SubRowsExpanded
            Case False
                If Highlighted Then
                    IconImage = VeltaNoForm.UIIcons("HighlightedCollapsedRowArrow")
                Else
                    IconImage = VeltaNoForm.UIIcons("CollapsedRowArrow")
                End If
            Case True
                If Highlighted Then
                    IconImage = VeltaNoForm.UIIcons("HighlightedExpandedRowArrow")
                Else
                    IconImage = VeltaNoForm.UIIcons("ExpandedRowArrow")
                End If
        End Select
        ' Drawn at the ExpandIconArea origin, shifted up by the scroll offset.
        GridGraphics.DrawImage(IconImage, ExpandIconArea.Left, ExpandIconArea.Top - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
    End Sub

    Private Sub DrawVeltaNoIcon(GridGraphics As Graphics)
        ' Centres the icon vertically and applies the scroll offset in one value: Height 20, icon
        ' 16 and offset 50 give 2 - 50 = -48, so the icon is drawn at Top - 48.
        Dim MarginDelta As Integer = (Height - VeltaNoIcon.Height) / 2
        MarginDelta += (0 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
        GridGraphics.DrawImage(VeltaNoIcon, Left + DeltaVeltaNoIcon, Top + MarginDelta)
    End Sub
    Private Sub DrawConfigurationIcon(GridGraphics As Graphics)
        ' Root objects never show the configuration marker.
        If Me.SourceVeltaNoObject.IsRootObject Then
            Exit Sub
        End If
        If SourceVeltaNoObject.CarriesConfigurationTools Then
            Dim IconArea As Rectangle = ConfigurationOrSystemIconArea
            Dim MaskBrush As New SolidBrush(ParentRow.ParentQuery.ParentTreeView.BackColor)
            ' Placed one pixel right and down from the shared 4 by 4 corner area.
            GridGraphics.DrawImage(VeltaNoForm.UIIcons("ItemHasConfigurationIcon"), IconArea.X + 1, IconArea.Y + 1 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
            MaskBrush.Dispose()
        End If
    End Sub
    Private Sub DrawSystemIcon(GridGraphics As Graphics)
        ' Only system objects get this marker, drawn at the same corner area as the configuration
        ' marker.
        If Not SourceVeltaNoObject.IsSystem Then
            Exit Sub
        End If
        Dim IconArea As Rectangle = ConfigurationOrSystemIconArea
        Dim MaskBrush As New SolidBrush(ParentRow.ParentQuery.ParentTreeView.BackColor)
        GridGraphics.DrawImage(VeltaNoForm.UIIcons("ItemIsSystem"), IconArea.X + 1, IconArea.Y + 1 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
        MaskBrush.Dispose()
    End Sub
    Private Sub DrawMultiUserIcon(GridGraphics As Graphics)
        ' The cases are tried in order and the first true one exits, so the Nothing check protects
        ' the later ones. The marker is drawn only for a root object in an enhanced multi-user
        ' environment that a collaborative work manager reports as open by several users.
        Select Case True
            Case SourceVeltaNoObject Is Nothing
                Exit Sub
            Case Not SourceVeltaNoObject.IsRootObject
                Exit Sub
            Case Not SourceVeltaNoObject.Environment(True).EnhancedMultiUser
                Exit Sub
            Case VeltaNoGlobalStuff.Session.CollaborativeWorkManager Is Nothing
                Exit Sub
            Case Not VeltaNoGlobalStuff.Session.CollaborativeWorkManager.IsObjectOpenBySeveralUsers(SourceVeltaNoObject)
                Exit Sub
        End Select
        Dim IconArea As Rectangle = ConfigurationOrSystemIconArea
        Dim MaskBrush As New SolidBrush(ParentRow.ParentQuery.ParentTreeView.BackColor)
        ' A different icon marks an object that was saved since it was opened here.
        If VeltaNoGlobalStuff.Session.CollaborativeWorkManager.WasObjectSavedSinceOpeningIt(SourceVeltaNoObject) Then
            GridGraphics.DrawImage(VeltaNoGlobalStuff.Session.SystemIcons("ChangedMultiUserItem"), IconArea.X, IconArea.Y - 1 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
        Else
            GridGraphics.DrawImage(VeltaNoGlobalStuff.Session.SystemIcons("MultiUserItem"), IconArea.X, IconArea.Y - 1 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
        End If
        MaskBrush.Dispose()
    End Sub

    Private Sub DrawCheckBox(GridGraphics As Graphics)
        Dim CheckBoxIconImage As Image = Nothing
        ' Each check box or radio button state maps to its own shared icon; NoCheckBox leaves
        ' before anything is drawn.
        Select Case ParentRow.SourceVeltaNoObject.CheckBoxValue
            Case VeltaNoObject.CheckBoxValues.NoCheckBox
                Exit Sub
            Case VeltaNoObject.CheckBoxValues.CheckedClicked
                CheckBoxIconImage = VeltaNoForm.UIIcons("Checked")
            Case VeltaNoObject.CheckBoxValues.CheckBox
                CheckBoxIconImage = VeltaNoForm.UIIcons("CheckBox")
            Case VeltaNoObject.CheckBoxValues.DirectCheckBoxValue_SkyBlue
                CheckBoxIconImage = VeltaNoForm.UIIcons("CheckBoxBlue")
            Case VeltaNoObject.CheckBoxValues.DirectCheckBoxValue_SunSet
                CheckBoxIconImage = VeltaNoForm.UIIcons("CheckBoxOrange")
            Case VeltaNoObject.CheckBoxValues.DirectCheckBoxValue_Exclude
                CheckBoxIconImage = VeltaNoForm.UIIcons("CheckBoxExclude")
            Case VeltaNoObject.CheckBoxValues.IndirectCheckBoxValue_Exclude
                CheckBoxIconImage = VeltaNoForm.UIIcons("CheckBoxExcludeIndirect")

            Case VeltaNoObject.CheckBoxValues.RadioButtonUnchecked
                CheckBoxIconImage = VeltaNoForm.UIIcons("RadioButtonUnchecked")
            Case VeltaNoObject.CheckBoxValues.RadioButtonChecked_Green
                CheckBoxIconImage = VeltaNoForm.UIIcons("RadioButtoncheckedGreen")
            Case VeltaNoObject.CheckBoxValues.RadioButtonChecked_SunSet
                CheckBoxIconImage = VeltaNoForm.UIIcons("RadioButtoncheckedOrange")
            Case VeltaNoObject.CheckBoxValues.RadioButtonChecked_Blue
                CheckBoxIconImage = VeltaNoForm.UIIcons("RadioButtoncheckedBlue")

            Case VeltaNoObject.CheckBoxValues.DirectRadioButtonValue_Exclude
                CheckBoxIconImage = VeltaNoForm.UIIcons("RadioButtonExcludeRed")
            Case VeltaNoObject.CheckBoxValues.DirectRadioButtonValue_Exclude_Blue
                CheckBoxIconImage = VeltaNoForm.UIIcons("RadioButtonExcludeBlue")

        End Select
        ' The icon is drawn in HighSpeed mode, then AntiAlias is restored for the shapes drawn
        ' after it.
        GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        GridGraphics.DrawImage(CheckBoxIconImage, Left + DeltaCheckBox, Top + 3 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
        GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    End Sub

    Private Sub DrawExpandFieldsIcon(GridGraphics As Graphics, ForSelection As Boolean)
        ' A row with no cells has no fields to expand, so no arrow is drawn.
        If ParentRow.Cells.Count = 0 Then Return
        Dim Highlighted As Boolean = False
        ' Highlighted under the same three conditions as the sub-row arrow, using the tree view's
        ' fields-arrow hover pointer.
        If ParentRow.ParentQuery.ParentTreeView.MouseOverExpandeFieldsIcon Is Me And ParentRow.ParentQuery.ParentTreeView.MouseOverItem Is Me And ForSelection Then
            Highlighted = True
        End If
        Dim IconImage As Image = Nothing
        Select Case ParentRow.FieldsExpanded
            Case False
                If Highlighted Then
                    IconImage = VeltaNoForm.UIIcons("HighlightedCollapsedArrow")
                Else
                    IconImage = VeltaNoForm.UIIcons("CollapsedArrow")
                End If
            Case True
                If Highlighted Then
                    IconImage = VeltaNoForm.UIIcons("HighlightedExpandedArrow")
                Else
                    IconImage = VeltaNoForm.UIIcons("ExpandedArrow")
                End If
        End Select
        ' Drawn at the fields offset, 6 pixels below Top to match ExpandFieldsIconArea.
        GridGraphics.DrawImage(IconImage, Left + DeltaExpandFieldsIcon, Top + 6 - ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
    End Sub

    Private Sub DrawDisplayedLabel(GridGraphics As Graphics)
        Using TextBrush As New SolidBrush(ParentRow.ForeColor)
            Dim DisplayedLabel As String = Me.DisplayedLabel(ParentRow.UseExtendedLabel)
            ' Uses the icon's centring gap so the text top lines up with the icon top.
            Dim MarginDelta As Integer = (Height - VeltaNoIcon.Height) / 2
            MarginDelta -= ParentRow.ParentQuery.ParentTreeView.VerticalOffSet
            GridGraphics.DrawString(DisplayedLabel, Font, TextBrush, Left + DeltaDisplayedLabel, Top + MarginDelta)
            GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        End Using
    End Sub

    Public Sub DrawMouseOverContour(GridGraphics As Graphics)
        ' Outlines the header capsule in dark grey, 1 pixel wide, shifted by the scroll offset.
        Using LigthBluePen As New Pen(Color.FromArgb(255, 78, 78, 78), 1)
            GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using pth As System.Drawing.Drawing2D.GraphicsPath = RowBorderPath
                Using m As New Drawing2D.Matrix
                    m.Translate(0, -ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
                    pth.Transform(m)
                End Using
                GridGraphics.DrawPath(LigthBluePen, pth)
            End Using
        End Using
    End Sub

    Public Sub DrawDraggedOver(GridGraphics As Graphics) Implements IVeltaNoTreeViewItem.DrawDraggedOver
        GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using pth As System.Drawing.Drawing2D.GraphicsPath = RowBorderPath
            Using m As New Drawing2D.Matrix
                m.Translate(0, -ParentRow.ParentQuery.ParentTreeView.VerticalOffSet)
                pth.Transform(m)
            End Using


            ' The pen comes from the tree view and is not disposed here.
            GridGraphics.DrawPath(ParentRow.ParentQuery.ParentTreeView.DragOverPen, pth)
        End Using


    End Sub

    Private Function GetShortenedLabel() As String
        ' String.Copy gives a separate instance because TextFormatFlags.ModifyString makes
        ' MeasureText write the ellipsis-shortened text into the string it is passed; the source
        ' object's own label string is left alone.
        Dim Label As String = String.Copy(ParentRow.SourceVeltaNoObject.DisplayedLabel(ParentRow.UseExtendedLabel))
        ' Available width runs from the label's left edge to the header's right edge, less 5
        ' pixels.
        Dim MaxWidth As Integer = Right - DisplayedLabelArea.Left - 5
        TextRenderer.MeasureText(Label, Font, New Size(MaxWidth, 0), TextFormatFlags.ModifyString Or TextFormatFlags.WordEllipsis)
        Return Label
    End Function

    Public Function HitTest(MousePosition As Point, Optional ByVal SurfaceTest As Boolean = False) As IVeltaNoUIItem Implements IVeltaNoUIItem.HitTest
        ' The shared hit test decides whether the point falls on this header.
        If VeltaNoCommonControlTools.HitTest(MousePosition, Me) Then
            Return Me
        Else
            Return Nothing
        End If

    End Function

    Private Sub SubHitTest(MousePosition As Point, MouseAction As MouseActions, MouseButton As MouseButtons) Implements IVeltaNoUIItem.SubHitTest
        Dim BlockDoubleClick As Boolean = False
        Dim DoNotRebuildBridgeLinks As Boolean = False
        Try
            Select Case MouseAction
                Case MouseActions.MouseUp

                    ' Any mouse-up on the header clears the active UI's navigation source first.
                    SourceVeltaNoObject.Session.ActiveUI.SourceNavigationObject = Nothing
                    ' Cases are tried in order: the close button swallows the mouse-up since Click
                    ' handles it, a right click selects and opens the ribbon's contextual menu at
                    ' the cursor even over an arrow, then the sub-row arrow, the check box and the
                    ' fields arrow each toggle their state, and a left click elsewhere links to
                    ' selected graphical blocks and selects the row.
                    Select Case True

                        Case MouseOverCloseButton
                            Exit Sub

                        Case MouseButton = Windows.Forms.MouseButtons.Right
                            ParentRow.SetSelection()
                            ParentRow.ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetContextualMenu.Show(Cursor.Position)

                        Case VeltaNoCommonControlTools.HitTest(MousePosition, ExpandIconArea)
                            If ParentRow.HasChildren And ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
                                ParentRow.SubRowsExpanded = Not ParentRow.SubRowsExpanded
                            End If

                        Case VeltaNoCommonControlTools.HitTest(MousePosition, CheckBoxIconArea.Left, CheckBoxIconArea.Top, CheckBoxIconArea.Right, CheckBoxIconArea.Bottom)
                            ParentRow.SourceVeltaNoObject.CheckBoxClicked()
                            BlockDoubleClick = True

                        Case VeltaNoCommonControlTools.HitTest(MousePosition, ExpandFieldsIconArea.Left, ExpandFieldsIconArea.Top, ExpandFieldsIconArea.Right, ExpandFieldsIconArea.Bottom)
                            If ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode Then
                                If CanExpandFields Then
                                    ParentRow.FieldsExpanded = Not ParentRow.FieldsExpanded
                                    DoNotRebuildBridgeLinks = True
                                End If
                            End If
                        Case Else
                            ParentRow.AttemptLinkWithSelectedGraphicalBlocks()
                            ParentRow.SetSelection()
                    End Select
                Case MouseActions.MouseMove
                    ' The tooltip is rebuilt only when ownership moves to this header, not on
                    ' every move.
                    If ParentRow.ParentQuery.ParentTreeView.GridToolTipOwnerGridItem IsNot Me Then SetGridToolTip()
                    SetMouseOverIcon(MousePosition)
                    SetMouseOverCloseButton(MousePosition)

                Case MouseActions.MouseDoubleClick
                    ' Double clicks on the check box are ignored, so fast check-box toggling does
                    ' not also expand the row.
                    If Not VeltaNoCommonControlTools.HitTest(MousePosition, CheckBoxIconArea.Left, CheckBoxIconArea.Top, CheckBoxIconArea.Right, CheckBoxIconArea.Bottom) Then

                        ' In a non-modal form, on an expandable row, with no graphical elements
                        ' selected: a terminal strip shown in its editor's main view opens its own
                        ' strip view, anything else toggles its fields. Otherwise the ribbon's
                        ' double-click action runs.
                        If Not ParentRow.ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.Modal AndAlso CanExpandFields AndAlso Not ParentRow.ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.AreSelectedObjectsGraphicalElements Then

                            Dim ParentEditor As VeltaNoEditorForm = TryCast(VeltaNoControlDisplayTools.GetParentVeltaNoForm(ParentRow.ParentQuery.ParentTreeView), VeltaNoEditorForm)
                            Dim Strip As VeltaNoTerminalStrip = TryCast(ParentRow.SourceVeltaNoWorkObject, VeltaNoTerminalStrip)
                            If Strip IsNot Nothing AndAlso ParentEditor IsNot Nothing AndAlso GetView Is ParentEditor.MainView Then

                                ParentEditor.OpenTerminalStripView(Strip)
                            Else
                                ParentRow.FieldsExpanded = Not ParentRow.FieldsExpanded
                            End If
                        Else

                            ParentRow.ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.FormRibbon.RibbonTemplate.ExecuteDoubleClick()
                        End If
                    End If

                Case MouseActions.Click
                    ' Closing happens on Click, which is why the mouse-up branch leaves the close
                    ' button alone.
                    If MouseOverCloseButton Then
                        ParentRow.GetView.ParentVeltaNoUI.HideOptionsView()
                    End If

            End Select
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetMouseOverIcon(MousePosition As Point)
        ' The sub-row arrow wins; the fields-arrow pointer is updated only when the pointer is not
        ' over the sub-row arrow.
        If ExpandIconArea.Contains(MousePosition) Then
            ParentRow.ParentQuery.ParentTreeView.MouseOverExpandeRowIcon = Me
        Else
            ParentRow.ParentQuery.ParentTreeView.MouseOverExpandeRowIcon = Nothing
            If ExpandFieldsIconArea.Contains(MousePosition) Then
                ParentRow.ParentQuery.ParentTreeView.MouseOverExpandeFieldsIcon = Me
            Else
                ParentRow.ParentQuery.ParentTreeView.MouseOverExpandeFieldsIcon = Nothing
            End If
        End If
    End Sub

    Private Sub SetMouseOverCloseButton(MousePosition As Point)
        ' Tested against the unscrolled close button area; the setter repaints only on a change.
        If CloseButtonArea.Contains(MousePosition) Then
            MouseOverCloseButton = True
        Else
            MouseOverCloseButton = False
        End If
    End Sub

    ''' <summary>
    ''' Filled by ResetDisplayedLabelSize and read as the width of DisplayedLabelArea.
    ''' </summary>
    Private _DisplayedLabelTextSize As New Size

    Private Sub ResetDisplayedLabelSize(ByVal ForRootRow As Boolean)
        Dim ExtendedLabel As Boolean = False
        ' Root rows are always measured with the extended label; other rows follow the row's own
        ' setting.
        Select Case ForRootRow
            Case True
                ExtendedLabel = True
            Case False
                ExtendedLabel = ParentRow.UseExtendedLabel
        End Select
        ' Measures through the form when there is one, otherwise through the shared measuring
        ' helper.
        If ParentRow.ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
            _DisplayedLabelTextSize = VeltaNoCommonControlTools.MeasureText(DisplayedLabel(ExtendedLabel), Font)
        Else
            _DisplayedLabelTextSize = ParentRow.ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(DisplayedLabel(ExtendedLabel), Font)
        End If
    End Sub

    Public Sub ResetRowHeaderWidth(ByVal ForRootRow As Boolean)
        ' Tree view positions are reset before measuring so the label area and arrow position are
        ' built from fresh values.
        ParentRow.ParentQuery.ParentTreeView.ResetPositions()
        ResetDisplayedLabelSize(ForRootRow)
        ' The needed width runs from the sub-row arrow to 20 pixels past the label. Since the
        ' arrow starts HalfHeight in, this is DeltaDisplayedLabel + text width - HalfHeight + 20;
        ' with 69, 100 and 10 that is 179. Assigning Width triggers the setter and the query-wide
        ' recalculation.
        Width = DisplayedLabelArea.Right - ExpandIconArea.Left + 20
    End Sub



    Public Sub RecalculateRowHeadersWidth()
        ' The old shared width is kept to decide below whether a full redisplay is needed.
        Dim CurrentWidth As Integer = ParentRow.ParentQuery.RowHeaderWidth
        ' Seeding with this header's own requirement counts it even if the row does not reference
        ' this header yet.
        Dim Value As Integer = _MinimalRequiredWidth
        ' The query-wide width is the maximum over all headers and is rebuilt from scratch each
        ' time, so it can shrink too: requirements of 120, 179 and 150 give 179.
        For Each Row In ParentRow.ParentQuery.Rows
            If Row.RowHeader IsNot Nothing Then
                If Row.RowHeader.MinimalRequiredWidth > Value Then
                    Value = Row.RowHeader.MinimalRequiredWidth
                End If
            End If
        Next
        ParentRow.ParentQuery.RowHeaderWidth = Value
        ' The tree view redisplays only after construction and only when the shared width actually
        ' changed.
        If Not InCreation And Value <> CurrentWidth Then
            ParentRow.ParentQuery.ParentTreeView.ResetDisplay(False)
        End If

    End Sub

    Public Sub SetGridToolTip() Implements IVeltaNoUIItem.SetGridToolTip
        ' The tooltip is reset to this header only once; text is attached only when the label is
        ' shown shortened.
        If ParentRow.ParentQuery.ParentTreeView.GridToolTipOwnerGridItem IsNot Me Then
            ParentRow.ParentQuery.ParentTreeView.ResetToolTip(Me)
            If DisplayShortLabel Then
                ParentRow.ParentQuery.ParentTreeView.GridToolTip.SetToolTip(ParentRow.ParentQuery.ParentTreeView, SourceVeltaNoObject.DisplayedLabel(False))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the position caches so the next read asks the row again. _DeltaVeltaNoIcon is kept.
    ''' </summary>
    Public Sub ResetPositions() Implements IVeltaNoTreeViewItem.ResetPositions
        _LeftCalculated = False
        _TopCalculated = False
        _WidthCalculated = False
        _HeightCalculated = False
        _DeltaExpandFieldsIcon = -1
    End Sub

    Public Sub FreezeCalculatedPositions() Implements IVeltaNoTreeViewItem.FreezeCalculatedPositions
        ' Marks the caches valid without computing them, so it returns correct values only after
        ' each property has been read once, as CalculateArea does.
        _LeftCalculated = True
        _TopCalculated = True
        _WidthCalculated = True
        _HeightCalculated = True
    End Sub

    Private Sub CalculateArea()

        ' Reading the four properties fills their caches before they are frozen; the option tree
        ' view root width is never cached.
        Dim L As Integer = Left
        Dim T As Integer = Top
        Dim W As Integer = Width
        Dim H As Integer = Height
        FreezeCalculatedPositions()
    End Sub

    Public Sub Remove() Implements IVeltaNoTreeViewItem.Remove
        ' Releases the icon and font and breaks the link in both directions; members that go
        ' through ParentRow cannot be used afterwards.
        If _VeltaNoIcon IsNot Nothing Then
            _VeltaNoIcon.Dispose()
        End If
        _Font.Dispose()
        _ParentRow.RowHeader = Nothing
        _ParentRow = Nothing
    End Sub

    ''' <summary>
    ''' Does nothing while the session suspends refresh, or when there is no source object. Dropping
    ''' the icon makes the next VeltaNoIcon read rebuild it at the current row size.
    ''' </summary>
    Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements IVeltaNoUIItem.Refresh
        If VeltaNoGlobalStuff.Session.SuspendRefresh Then
            Exit Sub
        End If

        If SourceVeltaNoObject Is Nothing Then Exit Sub
        If _VeltaNoIcon IsNot Nothing Then
            _VeltaNoIcon.Dispose()
        End If
        _VeltaNoIcon = Nothing
        ' Only the text size is remeasured here; MinimalRequiredWidth and the shared
        ' RowHeaderWidth change only through ResetRowHeaderWidth or the Width setter.
        ResetPositions()
        ResetDisplayedLabelSize(ParentRow.IsRootRow)
    End Sub

    Private Function GetDisplayedParent() As VeltaNoObject
        ' The source object of the row that owns this row's query, or Nothing for a top-level
        ' query.
        Dim ParentObject As VeltaNoObject = Nothing
        If ParentRow.ParentQuery.ParentRow IsNot Nothing Then
            ParentObject = ParentRow.ParentQuery.ParentRow.SourceVeltaNoObject
        End If
        Return ParentObject
    End Function

    Public Function CanPasteOn(GridItemToPasteOn As IVeltaNoUIItem) As Boolean Implements IVeltaNoTreeViewItem.CanPasteOn
        ' Pasting onto the object's current parent is refused outright; every other target must be
        ' reported Allowed by the source object.
        If GridItemToPasteOn.SourceVeltaNoObject Is SourceVeltaNoObject.Parent(False) Then
            Return False
        End If
        Return SourceVeltaNoObject.CanPasteOn(GridItemToPasteOn.SourceVeltaNoObject) = VeltaNoObject.AllowAsChildStatuses.Allowed
    End Function

    Public Function SetAlternativeSelectedItem() As IVeltaNoUIItem Implements IVeltaNoTreeViewItem.SetAlternativeSelectedItem
        ' No alternative selection: always Nothing.
        Return Nothing
    End Function

    Public Sub DrawIndirectSelection(ControlGraphics As Graphics, MousePosition As Point) Implements IVeltaNoUIItem.DrawIndirectSelection

    End Sub

    Public Sub DrawMouseOver(ControlGraphics As Graphics) Implements IVeltaNoUIItem.DrawMouseOver
        Try
            ' A header already removed draws nothing; otherwise the whole row repaints, then any
            ' bridge lines crossing it are drawn on top.
            If ParentRow Is Nothing Then Exit Sub
            ParentRow.Draw(ControlGraphics, False, True, False)
            ParentRow.DrawPotentialBridgelinesPassingOver(ControlGraphics)
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetVeltaNoIcon() As Image
        ' The icon may be at most 80% of the minimum row height, rounded: 20 gives 20 - 4 = 16,
        ' and 22 gives 22 - CInt(4.4) = 18.
        Dim MaxHeight As Integer = ParentRow.ParentQuery.ParentTreeView.MinimumRowHeight - CInt(0.2 * ParentRow.ParentQuery.ParentTreeView.MinimumRowHeight)

        ' Resized into a square box of that size.
        Dim _VeltaNoIconResized As Image = VeltaNoControlDisplayTools.ResizeImage(ParentRow.SourceVeltaNoObject.IconImage, _
                                                                                New Size(MaxHeight, MaxHeight), True)
        Return _VeltaNoIconResized
    End Function

    Public Sub Cut() Implements IVeltaNoTreeViewItem.Cut
        ' Cut, Copy and Paste do nothing on a removed header.
        If SourceVeltaNoObject Is Nothing Then Exit Sub
        SourceVeltaNoObject.Cut(False, False, True)
    End Sub

    Public Sub Copy() Implements IVeltaNoTreeViewItem.Copy
        If SourceVeltaNoObject Is Nothing Then Exit Sub
        SourceVeltaNoObject.Copy(False, False)
    End Sub

    Public Sub Paste() Implements IVeltaNoTreeViewItem.Paste
        If SourceVeltaNoObject Is Nothing Then Exit Sub
        SourceVeltaNoObject.Paste(False, False, True, Nothing)
    End Sub

    Public Function ShouldDrawCloseButton() As Boolean
        ' The close button belongs only to the root row of an option tree view; each link of the
        ' chain is checked so detached headers answer False.
        If ParentRow Is Nothing Then
            Return False
        End If
        If ParentRow.IsRootRow = False Then
            Return False
        End If
        If ParentRow.ParentQuery Is Nothing Then
            Return False
        End If
        If ParentRow.ParentQuery.ParentTreeView Is Nothing Then
            Return False
        End If
        Return ParentRow.ParentQuery.ParentTreeView.IsOptionTreeView
    End Function

    Private Sub DrawCloseButton(GridGraphics As System.Drawing.Graphics)
        If Not ShouldDrawCloseButton() Then
            Exit Sub
        End If

        ' While hovered, a disc in the tree view background color is filled behind the cross.
        If MouseOverCloseButton Then
            Using CloseButtonDotBrush As New SolidBrush(ParentRow.ParentQuery.ParentTreeView.BackColor)
                Using pth As Drawing2D.GraphicsPath = CloseButtonDotPath
                    GridGraphics.FillPath(CloseButtonDotBrush, pth)
                End Using
            End Using
        End If

        ' The cross is drawn with the tree view's CloseXPen, which is not disposed here.
        Using pth As Drawing2D.GraphicsPath = CloseButtonXPath
            GridGraphics.DrawPath(ParentRow.ParentQuery.ParentTreeView.CloseXPen, pth)
        End Using

    End Sub
End Class
