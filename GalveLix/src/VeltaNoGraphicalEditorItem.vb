' Keeps one diagram element together with the chain of containing elements, called the graphical
' context, through which it was reached in a graphical display, and acts on that element for the
' display. Drawing, highlighting and hit testing go to the element's own methods, each given the
' display's zoom ratio, offset and back colour; a hit test returns a new item for whatever element
' it finds. Mouse positions move between the control's top-down pixels and the element's bottom-up
' object units through GetScaledMousePosition and GetPositionRelativeToGraphicalDisplay, and the
' wire and multi-phase elastic previews are built on that pair. Whether an item is selected is not
' stored on it; it is read from the UI's selected list by matching source objects. Ribbon commands
' arrive through ExecuteFunctionCall, and GetRibbonTemplate rewires Save, SaveAs and Close to this
' item and Paste and Delete to the root item, and adds the assignment buttons whose actions reach
' the selected blocks.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports ElviNo

''' <summary>
''' This is one selectable diagram element in a graphical display. It handles drawing, hit testing,
''' area selection, wire previews and the ribbon commands for its source element.
''' </summary>
Public Class VeltaNoGraphicalEditorItem
    Implements VeltaNoInterfaces.IVeltaNoGraphicalEditorItem
    Implements VeltaNoInterfaces.IVeltaNoMenuCaller
    ''' <summary>
    ''' Shared name for the layout catalogue command: GetRibbonTemplate builds the ribbon item with
    ''' it and ExecuteFunctionCall matches it, so changing it here changes both ends together.
    ''' </summary>
    Public Const cstAssignFromCatalogueForLayout = "AssignFromCatalogueForLayout"

    ''' <summary>
    ''' Display that owns this item; it supplies the zoom ratio, offset, height, width and root item
    ''' used by every conversion and draw. Remove sets it to Nothing, and most members then read it
    ''' without a null check, so they must not be called on a removed item.
    ''' </summary>
    Private _ParentGraphicalDisplay As VeltaNoGraphicalDisplay
    ''' <summary>
    ''' Plain flag for the interface; setting it triggers no repaint, unlike IndirectMouseOver.
    ''' </summary>
    Private _MouseOver As Boolean
    ''' <summary>
    ''' Backing value for IndirectMouseOver; only its setter changes it, so the tree view repaint
    ''' happens on each real change.
    ''' </summary>
    Private _IndirectMouseOver As Boolean
    ''' <summary>
    ''' Declared WithEvents so the ObjectDeleted handler at the end of the class runs; assigning a
    ''' new element to this field moves the handler to the new instance, and assigning Nothing
    ''' detaches it.
    ''' </summary>
    Private WithEvents _SourceVeltaNoGraphicalElement As VeltaNoGraphicalElement
    ''' <summary>
    ''' Chain of elements from the top of the display down to this element. DrawSelected,
    ''' DrawMouseOver, DrawIndirectSelection and the area hit test all pass it on, its first entry
    ''' becomes the display's source object on select, and Refresh replaces the entry for this
    ''' element when the element is swapped.
    ''' </summary>
    Private _GraphicalContext As VeltaNoDictionary
    '########################################################################
    Public Sub New(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, ByVal ParentGraphicalDisplay As VeltaNoGraphicalDisplay, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        ' The source element is adjusted before the context is stored, because the adjustment may
        ' shorten the context passed in. The stored context then ends at the element this item
        ' actually holds. Any exception is swallowed, which can leave both fields Nothing.
        Try
            ' GraphicalContext is passed ByRef to GetAdjustedSourceElement, so entries it removes
            ' are gone from the caller's dictionary as well as from the copy stored below.
            _SourceVeltaNoGraphicalElement = GetAdjustedSourceElement(SourceGraphicalElement, GraphicalContext)
            _ParentGraphicalDisplay = ParentGraphicalDisplay

            If GraphicalContext Is Nothing Then
                ' With no context given, the element's own natural context is used, so later draws
                ' and selection still have a chain to work from.
                _GraphicalContext = SourceVeltaNoGraphicalElement.GetNaturalGraphicalContext
            Else
                ' The dictionary passed in is stored by reference, not copied, so HitTest and
                ' SelectWithSelectionArea hand over ownership of the dictionaries they build for
                ' each new item.
                _GraphicalContext = GraphicalContext
            End If
        Catch ex As Exception

        End Try
    End Sub
    '########################################################################
    Public ReadOnly Property ParentGraphicalDisplay As VeltaNoGraphicalDisplay
        Get
            Return _ParentGraphicalDisplay
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property GetView As VeltaNoInterfaces.IVeltaNoView Implements IVeltaNoUIItem.GetView
        Get
            ' After Remove the display is Nothing, so GetView returns Nothing and Selected,
            ' SelectedIndirect and the Selected setter all fall back through their guards.
            If ParentGraphicalDisplay Is Nothing Then Return Nothing
            Return ParentGraphicalDisplay.GetView
        End Get
    End Property
    '########################################################################
    Public Property MouseOver As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.MouseOver
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            _MouseOver = value
        End Set
    End Property
    '########################################################################
    Public Property IndirectMouseOver As Boolean Implements IVeltaNoUIItem.IndirectMouseOver
        Get
            Return _IndirectMouseOver
        End Get
        Set(ByVal value As Boolean)
            ' The tree view is invalidated only on a real change. The display must be set before
            ' this is used.
            If value <> _IndirectMouseOver Then
                _IndirectMouseOver = value
                ' Invalidating the tree view makes it repaint so the indirect highlight appears
                ' there as well as on the diagram.
                ParentGraphicalDisplay.GetView.TreeView.Invalidate()
            End If
        End Set
    End Property
    '########################################################################
    Public Property Selected As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.Selected
        Get
            ' Selection is derived rather than stored, so without a view there is no selected list
            ' to search and the answer is False.
            If GetView Is Nothing Then Return False
            If IsItemSelected() Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' Setting the value it already has does nothing. Selecting also makes the first
            ' context entry the display's source object; clearing only asks the UI to keep some
            ' object selected.
            Try
                ' Because the getter matches by source object, selecting a fresh item for an
                ' element that another item already holds in the selection also leaves here
                ' without adding a duplicate.
                If value = Selected Then Exit Property
                If GetView Is Nothing Then Exit Property
                If GetView.ParentVeltaNoUI Is Nothing Then Exit Property
                If value Then
                    ' The UI list is what the getter searches later, so adding Me here is what
                    ' makes Selected read True afterwards.
                    GetView.ParentVeltaNoUI.AddToSelectedItems(Me)
                    Dim VeltaNoView As VeltaNoView = TryCast(GetView, VeltaNoView)
                    If VeltaNoView IsNot Nothing Then
                        If VeltaNoView.GraphicalDisplay IsNot Nothing Then
                            If GraphicalContext IsNot Nothing AndAlso GraphicalContext.Count > 0 Then
                                ' The first context entry is the top of the chain; for an item
                                ' built by HitTest it is the root item's element, so selecting a
                                ' nested hit still sets the display's source object to the
                                ' top-level element.
                                VeltaNoView.GraphicalDisplay.SourceVeltaNoObject = GraphicalContext.List(0)
                            End If
                        End If
                    End If
                Else
                    GetView.ParentVeltaNoUI.EnsureAnObjectIsSelected()
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    '########################################################################
    Public ReadOnly Property SourceVeltaNoObject As VeltaNoObject Implements VeltaNoInterfaces.IVeltaNoUIItem.SourceVeltaNoObject
        Get
            ' The element is returned typed as the base object; the typed properties below cast
            ' the same field and give Nothing when the element is of another kind.
            Return _SourceVeltaNoGraphicalElement
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceVeltaNoGraphicalElement As VeltaNoGraphicalElement
        Get
            Return _SourceVeltaNoGraphicalElement
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceVeltaNoOPR As VeltaNoOPR
        Get
            ' Each typed view returns Nothing when the element is not of that type;
            ' ShouldAskForLibraryFolder, DrawFrameIfNeeded and the ribbon code test an element's
            ' kind this way.
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoOPR)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceVeltaNoGraphicalObject As VeltaNoGraphicalObject
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoGraphicalObject)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceVeltaNoGraphicalIO As VeltaNoGraphicalIO
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoGraphicalIO)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SelectedIndirect As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.SelectedIndirect
        Get
            If GetView Is Nothing Then Return False
            ' Any kind of UI item in the selection counts here, not only graphical editor items,
            ' and the comparison is by reference identity of the source objects.
            For Each IVeltaNoUIItem As VeltaNoInterfaces.IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                ' An item is indirectly selected when another item holding the same source object
                ' is in the selection.
                If Not IVeltaNoUIItem Is Me And IVeltaNoUIItem.SourceVeltaNoObject Is Me.SourceVeltaNoObject Then Return True
            Next
            ' An empty selection, or one whose only match is this item itself, gives False.
            Return False
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property GraphicsOwnerControl As Control Implements VeltaNoInterfaces.IVeltaNoUIItem.GraphicsOwnerControl
        Get
            ' The display control itself is what this item paints on.
            Return ParentGraphicalDisplay
        End Get
    End Property
    '########################################################################
    Private ReadOnly Property BaseAngle As Integer
        Get
            ' A top-level element has no parent element and reports 0; a nested one reports its
            ' parent's Angle.
            If SourceVeltaNoGraphicalElement.ParentGraphicalElement IsNot Nothing Then
                Return SourceVeltaNoGraphicalElement.ParentGraphicalElement.Angle
            End If
            Return 0
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceGraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property GraphicalContext As VeltaNoDictionary
        Get
            Return _GraphicalContext
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceLayoutBlock As VeltaNoLayoutBlock
        Get
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoLayoutBlock)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceConnection As VeltaNoConnection
        Get
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoConnection)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceGraphicalGrouping As VeltaNoGraphicalGrouping
        Get
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoGraphicalGrouping)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceTitleBlock As VeltaNoTitleBlock
        Get
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoTitleBlock)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceLayoutInstance As VeltaNoLayoutInstance
        Get
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoLayoutInstance)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property SourceTextObject As VeltaNoTextObject
        Get
            Return TryCast(_SourceVeltaNoGraphicalElement, VeltaNoTextObject)
        End Get
    End Property
    '########################################################################
    Public ReadOnly Property InducedParenthoodLevel As Integer Implements VeltaNoInterfaces.IVeltaNoUIItem.InducedParenthoodLevel
        Get
            ' This always returns 1.
            Return 1
        End Get
    End Property
    '########################################################################
    Public Sub Draw(ByVal GraphicalDisplayGraphics As Graphics)
        ' The frame and the space-occupation watermark are drawn first, so the element paints on
        ' top of them.
        DrawFrameIfNeeded(GraphicalDisplayGraphics)
        ' The watermark goes down before the element, so the element's own drawing covers it where
        ' they overlap.
        DrawPhantomObjectsIfNeeded(GraphicalDisplayGraphics)
        Dim GraphicalContext As New VeltaNoDictionary
        ' Drawing uses a fresh context holding only the display's main element, not this item's
        ' stored context.
        GraphicalContext.Add(ParentGraphicalDisplay.MainVeltaNoGraphicalElement)
        ' View settings such as grid and empty attribute names are read at each paint, so toggling
        ' them in the view shows on the next repaint; GetView and its ParentVeltaNoUI must both be
        ' set here.
        SourceVeltaNoGraphicalElement.Draw(GraphicalContext, GraphicalDisplayGraphics, ParentGraphicalDisplay.ZoomRatio, GetView.ParentVeltaNoUI.ShowGrid, ParentGraphicalDisplay.BackColor, ParentGraphicalDisplay.OffSet, ShowEmptyAttributeNames:=ParentGraphicalDisplay.GetView.ShowEmptyAttributeNames, MarginOffSet:=SourceVeltaNoGraphicalElement.GetCurrentOffset(ParentGraphicalDisplay.ZoomRatio))
    End Sub
    '########################################################################
    Protected Sub DrawFrameIfNeeded(ByVal GraphicalDisplayGraphics As Graphics)
        ' Layout blocks and groupings get no frame, and only top-level elements (no parent) do.
        If SourceLayoutBlock IsNot Nothing Then Exit Sub
        If SourceGraphicalGrouping IsNot Nothing Then Exit Sub
        ' The smoothing mode is set on the shared Graphics and not restored, so drawing done later
        ' on the same Graphics in this paint is anti-aliased too.
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ''Managing frame
        If SourceVeltaNoGraphicalElement.ParentGraphicalElement Is Nothing Then
            ' The path is cloned because offsetting and scaling would otherwise change the
            ' element's own frame path.
            Dim FrameGraphicsPathClone As GraphicsPath = CType(SourceVeltaNoGraphicalElement.FrameGraphicsPath.Clone, GraphicsPath)
            Dim ScaleX As Single = ParentGraphicalDisplay.ZoomRatio
            Dim ScaleY As Single = ParentGraphicalDisplay.ZoomRatio
            ' The offset is divided by zoom because the path scaling multiplies it back. Example:
            ' offset (100,40) at zoom 2 becomes (50,20) and ends at (100,40).
            Dim DeltaX As Integer = ParentGraphicalDisplay.OffSet.X / ScaleY
            Dim DeltaY As Integer = ParentGraphicalDisplay.OffSet.Y / ScaleY
            Dim OffSet As New Point(DeltaX, DeltaY)

            ' The element's current offset is applied in object units before scaling, the same
            ' order GetPositionRelativeToGraphicalDisplay uses for points, so the frame lines up
            ' with hit tests and elastics.
            FrameGraphicsPathClone = SourceVeltaNoGraphicalElement.GetPathOffSetted(FrameGraphicsPathClone, , SourceVeltaNoGraphicalElement.GetCurrentOffset())
            Dim FrameGraphicsPath As GraphicsPath
            FrameGraphicsPath = SourceVeltaNoGraphicalElement.GetScaledAndTranslatedPath(FrameGraphicsPathClone, ScaleX, ScaleY, OffsetPoint:=OffSet)
            ' The frame is drawn with the element's own FramePen, which this method does not
            ' create and so does not dispose.
            GraphicalDisplayGraphics.DrawPath(SourceVeltaNoGraphicalElement.FramePen, FrameGraphicsPath)
            FrameGraphicsPath.Dispose()
        End If
    End Sub
    '########################################################################
    Private Sub DrawPhantomObjectsIfNeeded(ByVal GraphicalDisplayGraphics As System.Drawing.Graphics)
        ' This does nothing unless the session shows space occupation. The DirectCast requires the
        ' element to be a VeltaNoBaseObject.
        If Not DirectCast(SourceVeltaNoGraphicalElement, VeltaNoBaseObject).Session.ShowSpaceOccupation Then Exit Sub
        ' Nested elements skip this step, so the watermark is painted from top-level items only
        ' and once per paint.
        If SourceVeltaNoGraphicalElement.ParentGraphicalElement Is Nothing Then
            SourceVeltaNoGraphicalElement.WatermarkDrawingObjects.Draw(ParentGraphicalDisplay.MainVeltaNoGraphicalElement, GraphicalDisplayGraphics, ParentGraphicalDisplay.ZoomRatio, ParentGraphicalDisplay.OffSet, ParentGraphicalDisplay.MainVeltaNoGraphicalElement.GetCurrentOffset(ParentGraphicalDisplay.ZoomRatio))
        End If
    End Sub
    '########################################################################
    Public Sub DrawSelected(ByVal GridGraphics As Graphics, ByVal BackColor As Color, Optional ByVal Delta As Point = Nothing) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawSelected
        ' Delta is a copied structure, so offsetting it does not change the caller's point. Its
        ' default is (0,0).
        Delta.Offset(ParentGraphicalDisplay.OffSet)
        ' This overload uses the item's stored context, unlike Draw which builds a fresh one-entry
        ' context.
        SourceVeltaNoGraphicalElement.DrawSelected(GraphicalContext, GridGraphics, ParentGraphicalDisplay.ZoomRatio, ParentGraphicalDisplay.BackColor, GetView.IsActiveView(), Delta)
    End Sub
    '########################################################################
    Public Sub DrawSelected(ByVal GraphicalDisplay As VeltaNoGraphicalDisplay, ByVal GraphicalDisplayGraphics As Graphics)
        ' This overload starts from the display offset and adds the display's mouse delta, so the
        ' selection outline is drawn displaced by that delta rather than at the element's stored
        ' place.
        Dim Delta As Point = GraphicalDisplay.OffSet
        Dim AbsolutDelta As Point = GraphicalDisplay.MouseDelta
        ' The mouse delta is in object units, and zoom times root scale turns it into pixels.
        ' Example: (10,-5) at zoom 1.5 and scale 2 becomes (30,-15).
        AbsolutDelta = New Point(AbsolutDelta.X * ParentGraphicalDisplay.ZoomRatio * GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.Scale, AbsolutDelta.Y * ParentGraphicalDisplay.ZoomRatio * GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.Scale)
        ' The scale comes from the root item's element, not from this element, so scaling of
        ' intermediate nested elements is not part of the delta.
        Delta.Offset(AbsolutDelta)
        ' The empty arguments keep the element method's defaults; only the margin offset at the
        ' end is given, taken from the display's main element at the current zoom.
        SourceVeltaNoGraphicalElement.DrawSelected(GraphicalContext, GraphicalDisplayGraphics, GraphicalDisplay.ZoomRatio, GraphicalDisplay.BackColor, GraphicalDisplay.GetView.IsActiveView(), Delta, , , , , , , ParentGraphicalDisplay.MainVeltaNoGraphicalElement.GetCurrentOffset(ParentGraphicalDisplay.ZoomRatio))
    End Sub
    '########################################################################
    Public Function HitTest(ByVal MousePosition As Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem Implements IVeltaNoUIItem.HitTest
        Try
            ' A Graphics tied to the control's window is created for each test and disposed right
            ' after the element's hit test returns.
            Dim ControlGraphics As Graphics = System.Drawing.Graphics.FromHwnd(ParentGraphicalDisplay.Handle)

            ' Example: with a display 600 pixels high, a click at (40,100) reaches the element as
            ' (40,500).
            Dim NewMousePosition As Point
            ' The element's hit test works with Y pointing up, so the control's top-down Y is
            ' flipped against the display height.
            NewMousePosition = New Point(MousePosition.X, ParentGraphicalDisplay.Height - MousePosition.Y)
            ''Janv. 2011: control graphics pour le VeltaNoView pousse à 520000%
            Dim GraphicalContext As New VeltaNoDictionary
            ' The hit context starts at the root item's element. The returned item keeps this same
            ' context.
            GraphicalContext.Add(ParentGraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement)
            ' The test runs from this item's element while the context begins at the root item's
            ' element; the current selection and SurfaceTest are passed through unchanged.
            Dim HitTestedVeltaNoGraphicalElement As VeltaNoGraphicalElement = SourceVeltaNoGraphicalElement.HitTest(GraphicalContext, NewMousePosition, ControlGraphics, ParentGraphicalDisplay.ZoomRatio, GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems, , SurfaceTest, , ParentGraphicalDisplay.GetView.ShowEmptyAttributeNames, , MarginOffSet:=SourceVeltaNoGraphicalElement.GetCurrentOffset(ParentGraphicalDisplay.ZoomRatio))
            ControlGraphics.Dispose()
            If Not HitTestedVeltaNoGraphicalElement Is Nothing Then
                ' Each hit yields a new item object, so two hits on the same element are different
                ' items; selection code matches them by source object instead of by item identity.
                Return New VeltaNoGraphicalEditorItem(HitTestedVeltaNoGraphicalElement, ParentGraphicalDisplay, GraphicalContext)
            Else
                Return Nothing
            End If

        Catch Ex As Exception
            ' Any failure counts as nothing under the mouse.
            Return Nothing
        End Try
    End Function
    '########################################################################
    Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements IVeltaNoUIItem.Refresh
        ' The old reference is kept so it can be found and swapped in the context after the
        ' refresh.
        Dim OldGraphicalElement As VeltaNoGraphicalElement = _SourceVeltaNoGraphicalElement
        ' Nothing here means the item was removed or its element deleted, and there is nothing to
        ' refresh or redraw.
        If _SourceVeltaNoGraphicalElement Is Nothing Then Exit Sub
        ' RefreshObject may return another instance. The context entry is replaced so it keeps
        ' pointing at the current element.
        _SourceVeltaNoGraphicalElement = TryCast(_SourceVeltaNoGraphicalElement.RefreshObject(), VeltaNoGraphicalElement)
        ' When RefreshObject gives back Nothing, or something that is not a graphical element, the
        ' field becomes Nothing and the context is left as it was.
        If _SourceVeltaNoGraphicalElement IsNot Nothing AndAlso OldGraphicalElement IsNot _SourceVeltaNoGraphicalElement Then
            ' Replace takes the new element first and the old one second.
            GraphicalContext.Replace(_SourceVeltaNoGraphicalElement, OldGraphicalElement)
        End If
        ' With Redraw False only the element reference and context are updated and no repaint is
        ' queued.
        If Redraw Then

            If ParentGraphicalDisplay IsNot Nothing Then
                ' Invalidate only queues a repaint of the display; drawing happens in the next
                ' paint.
                ParentGraphicalDisplay.Invalidate()
            End If
        End If
    End Sub
    '########################################################################
    Public Sub SetGridToolTip() Implements VeltaNoInterfaces.IVeltaNoUIItem.SetGridToolTip
    End Sub
    '########################################################################
    Public Sub SubHitTest(ByVal MousePosition As Point, ByVal MouseAction As VeltaNoInterfaces.MouseActions, ByVal MouseButton As System.Windows.Forms.MouseButtons) Implements VeltaNoInterfaces.IVeltaNoUIItem.SubHitTest
    End Sub
    '########################################################################
    ''This position only correspond to actual graphics, not to objects coordinates
    Public Function GetScaledMousePosition(ByVal AbsoluteMousePosition As Point, Optional ByVal WithSnapToGrid As Boolean = True) As Point
        ' This is the inverse of GetPositionRelativeToGraphicalDisplay: it flips Y, removes the
        ' display offset, divides by the combined scale and zoom, then removes the element's local
        ' offset in object units.
        Try
            ''Ajout Oct. 2010: on doit UNE FOIS la position connue, passer à droite (x) / up (y) 
            Dim ControlPosition As System.Drawing.Point = New System.Drawing.Point(AbsoluteMousePosition.X, ParentGraphicalDisplay.Height - AbsoluteMousePosition.Y)

            '' Oct. 2010: s'il y a un scaling, il doit être appliqué avant le displacement
            Dim GraphicalDisplayPosition As Point = New Point(ControlPosition.X - ParentGraphicalDisplay.OffSet.X, ControlPosition.Y - ParentGraphicalDisplay.OffSet.Y)
            ' Example: height 600, display offset (20,30), combined scale 1 and zoom 2, no local
            ' offset. A click at (120,370) flips to (120,230), loses the offset to (100,200) and
            ' divides to (50,100) object units.
            Dim CorrectManipulationScaling As Single = SourceVeltaNoGraphicalElement.GetCombinedScales * ParentGraphicalDisplay.ZoomRatio
            ' The local offset is subtracted after the division because it is already in object
            ' units.
            Dim LocalOffSet As Point = SourceVeltaNoGraphicalElement.GetCurrentOffset()
            ' CInt rounds to the nearest value with halves going to even, so a pixel can land on
            ' either neighbouring object unit.
            Dim X As Integer = CInt(CSng(GraphicalDisplayPosition.X / CorrectManipulationScaling)) - LocalOffSet.X
            Dim Y As Integer = CInt(CSng(GraphicalDisplayPosition.Y / CorrectManipulationScaling)) - LocalOffSet.Y
            Dim PointSnappedToGrid As Point
            ' Snapping is left to the element with the view's snap setting, the display's context
            ' for adjusted positions and its click position before the move; the selection area
            ' passes False to get the raw converted point.
            If WithSnapToGrid Then
                PointSnappedToGrid = SourceVeltaNoGraphicalElement.GetPointSnappedToGrid(New Point(X, Y), ParentGraphicalDisplay.GetView.SnapToGrid(False), ParentGraphicalDisplay.GetRelevantGraphicalContextForAdjustedMousePosition(), ParentGraphicalDisplay.AdjustedlMouseClickPositionBeforeMove)
            Else
                PointSnappedToGrid = New Point(X, Y)
            End If
            Return PointSnappedToGrid
        Catch Ex As Exception
            ' On failure the raw pixel position comes back unconverted, so callers cannot tell it
            ' apart from object coordinates.
            Return AbsoluteMousePosition
        End Try
    End Function
    '########################################################################
    ''Position relative to center of control, to absolute position
    Public Function GetPositionRelativeToGraphicalDisplay(RelativePosition As Point, Optional ByVal NonInvertedY As Boolean = False) As Point
        ' Object units to pixels: add the element's local offset, multiply by zoom times the
        ' element's Scale, then add the display offset.
        Try
            'Ajout 2010.08.20: modification de la délicate fonction de Tooltip de grid
            Dim SourceConstructionPointLocalOffSet As Point = SourceVeltaNoGraphicalElement.GetCurrentOffset()
            ' RelativePosition is a structure passed by value, so offsetting it here leaves the
            ' caller's point unchanged.
            RelativePosition.Offset(SourceConstructionPointLocalOffSet)
            'Oct 2011: le scaling global doit se faire en 1 step, et non pas 2
            Dim CumulativeScales As Single = ParentGraphicalDisplay.ZoomRatio * SourceVeltaNoGraphicalElement.Scale()
            ' Example: point (50,100), no local offset, zoom 2, scale 1 and display offset (20,30)
            ' scale to (100,200) and shift to (120,230); with NonInvertedY and a height of 600, Y
            ' becomes 370, the click from the GetScaledMousePosition example.
            Dim RelativePositionAfterScaling As New Point(CInt((RelativePosition.X * CumulativeScales)), CInt(RelativePosition.Y * CumulativeScales))
            RelativePositionAfterScaling.Offset(ParentGraphicalDisplay.OffSet)
            ' Despite the flag's name, setting it is what flips Y back to top-down control
            ' coordinates. Without it, Y stays measured from the bottom.
            If NonInvertedY Then
                RelativePositionAfterScaling.Y = ParentGraphicalDisplay.Height - RelativePositionAfterScaling.Y
            End If
            Return RelativePositionAfterScaling
        Catch Ex As Exception
            ' The fallback is (0,0), which IsPointWithinDisplayedArea counts as inside the
            ' display.
            Return New Point()
        End Try
    End Function
    '########################################################################
    Public Overridable Sub DrawIndirectSelection(ByVal ControlGraphics As Graphics, ByVal MousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawIndirectSelection
        ' The brush is yellow with alpha 128, so what lies under the highlight stays visible.
        ' Using disposes it after the draw.
        Using BrushUsedForMouseOver As New System.Drawing.SolidBrush(Color.FromArgb(128, Color.Yellow))
            ' The highlight goes through the element's mouse-over drawing with this translucent
            ' brush, using the stored context and the display offset.
            SourceVeltaNoGraphicalElement.DrawMouseOver(GraphicalContext, ControlGraphics, ParentGraphicalDisplay.ZoomRatio, ParentGraphicalDisplay.BackColor, ParentGraphicalDisplay.GetView.IsActiveView(), ParentGraphicalDisplay.OffSet, BrushUsedForMouseOver, MarginOffSet:=ParentGraphicalDisplay.MainVeltaNoGraphicalElement.GetCurrentOffset(ParentGraphicalDisplay.ZoomRatio))
        End Using
    End Sub
    '########################################################################
    Public Sub DrawMouseOver(ByVal ControlGraphics As Graphics) Implements IVeltaNoUIItem.DrawMouseOver
        ' The highlight starts at the display offset and is moved below only while a construction
        ' point has the mouse.
        Dim SourceConstructionPointLocalOffSet As Point = ParentGraphicalDisplay.OffSet
        ' While a construction point is being dragged, the highlight follows it by its delta
        ' scaled to pixels.
        If VeltaNoConstructionPoint.MouseCapturedConstructionPoint IsNot Nothing Then
            ' Same scaling as GetPositionRelativeToGraphicalDisplay. Example: a construction point
            ' delta of (4,-2) at scale 1 and zoom 2.5 shifts the highlight by (10,-5) pixels.
            Dim CumulativeScales As Single = SourceVeltaNoGraphicalElement.Scale() * ParentGraphicalDisplay.ZoomRatio
            SourceConstructionPointLocalOffSet.Offset(New Point(CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.X * CumulativeScales), CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.Y * CumulativeScales)))
        End If

        ' No brush is given here, so the element draws with its own default highlight.
        SourceVeltaNoGraphicalElement.DrawMouseOver(GraphicalContext, ControlGraphics, ParentGraphicalDisplay.ZoomRatio, ParentGraphicalDisplay.BackColor, DrawingAreaOffSet:=SourceConstructionPointLocalOffSet, MarginOffSet:=ParentGraphicalDisplay.MainVeltaNoGraphicalElement.GetCurrentOffset(ParentGraphicalDisplay.ZoomRatio))
    End Sub
    '########################################################################
    Public Sub DrawElastic(ByVal GraphicalDisplayGraphics As Graphics, ByVal ElasticStartPoint As VeltaNoElasticStartPoint, ByVal RelativeEndPoint As Point)
        ' Without a start point there is nothing to anchor the line, so no preview is drawn.
        If ElasticStartPoint Is Nothing Then Exit Sub
        Dim SameView As Boolean = True
        ' SameView is always True, so this branch runs when the start point belongs to this view.
        ' Otherwise an off-page label is drawn.
        If SameView = (ElasticStartPoint.View Is ParentGraphicalDisplay.GetView) Then
            ' The start point's position is asked for with this view and the current end point,
            ' then both ends go through the same conversion so the line follows zoom and pan.
            Dim AbsoluteStartPoint As Point = GetPositionRelativeToGraphicalDisplay((ElasticStartPoint.Position(ParentGraphicalDisplay.GetView(), RelativeEndPoint)))
            Dim AbsoluteEndPoint As Point = GetPositionRelativeToGraphicalDisplay(RelativeEndPoint)
            GraphicalDisplayGraphics.DrawLine(ParentGraphicalDisplay.ElasticPen, AbsoluteStartPoint, AbsoluteEndPoint)
        Else
            ' Only the end point is placed on this view; the label is drawn beside the cursor.
            Dim AbsoluteEndPoint As Point = GetPositionRelativeToGraphicalDisplay(RelativeEndPoint)
            Dim SourceGraphicalBlock As VeltaNoGraphicalBlock = Nothing
            ' Only the first entry of each pending list on the editor form is used for the label.
            If Not ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink Is Nothing AndAlso ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink.Count > 0 Then
                SourceGraphicalBlock = TryCast(ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink.List(0), VeltaNoGraphicalBlock)
            End If
            Dim TextObjectToLink As VeltaNoTextObject = Nothing
            If Not ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.TextObjectToLink Is Nothing AndAlso ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.TextObjectToLink.Count > 0 Then
                TextObjectToLink = TryCast(ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.TextObjectToLink.List(0), VeltaNoTextObject)
            End If
            Dim OPRToInsert As VeltaNoOPR = Nothing
            If Not ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.SourceOPRForInsertionProcess Is Nothing Then
                OPRToInsert = ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.SourceOPRForInsertionProcess
            End If
            Dim ObjectToAddDisplay As VeltaNoGraphicalObject = Nothing
            ' The first match wins: block link, then OPR insertion, then text link. Format painter
            ' draws no label.
            Select Case True
                Case SourceGraphicalBlock IsNot Nothing
                    ObjectToAddDisplay = SourceGraphicalBlock
                    ParentGraphicalDisplay.OffPageElasticText.Draw(GraphicalDisplayGraphics, "  " & SourceGraphicalBlock.DisplayedLabel, AbsoluteEndPoint)
                Case OPRToInsert IsNot Nothing
                    ObjectToAddDisplay = OPRToInsert
                    ParentGraphicalDisplay.OffPageElasticText.Draw(GraphicalDisplayGraphics, "  OPR " & OPRToInsert.SheetPosition, AbsoluteEndPoint)
                Case TextObjectToLink IsNot Nothing
                    ObjectToAddDisplay = TextObjectToLink
                    ParentGraphicalDisplay.OffPageElasticText.Draw(GraphicalDisplayGraphics, "  TEXT: " & TextObjectToLink.Value, AbsoluteEndPoint)
                Case ParentGraphicalDisplay.CurrentIdleFunction = "FormatPainter"
                    ObjectToAddDisplay = ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.SourceFormatPainterGraphicalObject
            End Select
        End If
    End Sub
    '########################################################################
    Public Sub DrawElastic(ByVal GraphicalDisplayGraphics As Graphics, ByVal RelativeStartPoint As Point, ByVal RelativeEndPoint As Point)
        ' Both ends are in this element's object units and are converted the same way, so the
        ' elastic stays attached to the same points while zooming or panning.
        Dim AbsoluteStartPoint As Point = GetPositionRelativeToGraphicalDisplay(RelativeStartPoint)
        Dim AbsoluteEndPoint As Point = GetPositionRelativeToGraphicalDisplay(RelativeEndPoint)
        GraphicalDisplayGraphics.DrawLine(ParentGraphicalDisplay.ElasticPen, AbsoluteStartPoint, AbsoluteEndPoint)
    End Sub
    '########################################################################
    ''RelativePosition: in the coordinates of the object
    Public Sub DrawConnectionInsertionElastic(ByVal GraphicalDisplayGraphics As Graphics, ByVal RelativePosition As Point)
        ' The multi-phase ribbon item held by the library editor decides the insertion mode; with
        ' none set, no connection is being inserted and nothing is drawn.
        Dim VeltaNoRibbonItem As VeltaNoRibbonItem = ParentGraphicalDisplay.GetView.ParentVeltaNoEditorForm.MainEditorContainer.LibraryEditor.MultiPhaseItem
        If VeltaNoRibbonItem Is Nothing Then Exit Sub
        ' The cross shows only until the first point is clicked.
        If ParentGraphicalDisplay.ConnectionInsertionPoints.Count = 0 Then
            ParentGraphicalDisplay.DrawCross = True
        Else
            ParentGraphicalDisplay.DrawCross = False
        End If
        Dim AbsolutePosition As Point = GetPositionRelativeToGraphicalDisplay(RelativePosition)
        ' The function call name picks single-phase or multi-phase preview.
        Select Case VeltaNoRibbonItem.FunctionCall
            Case "OnePhaseConnection"

                ' A single-phase elastic is drawn only after exactly one point.
                If ParentGraphicalDisplay.ConnectionInsertionPoints.Count = 1 Then
                    DrawElastic(GraphicalDisplayGraphics, ParentGraphicalDisplay.ConnectionInsertionPoints(0), RelativePosition)
                End If

            Case Else
                ' Every function call other than OnePhaseConnection is previewed as multi-phase
                ' from the first placed point on.
                If ParentGraphicalDisplay.ConnectionInsertionPoints.Count >= 1 Then
                    DrawMultiPhaseElastic(GraphicalDisplayGraphics, RelativePosition)
                End If

        End Select
    End Sub
    '########################################################################
    Private Sub DrawMultiPhaseElastic(ByVal GraphicalDisplayGraphics As Graphics, ByVal RelativePosition As Point)
        ' n is the index of the last phase, so three phases give n=2 and the loops from 0 to n
        ' draw three lines.
        Dim n As Integer = ParentGraphicalDisplay.ConnectionMultiPhaseNumber - 1
        ' The number of points already placed picks the preview; four or more matches no case and
        ' nothing is drawn.
        Select Case ParentGraphicalDisplay.ConnectionInsertionPoints.Count
            Case 1
                Dim StartP As Point = ParentGraphicalDisplay.ConnectionInsertionPoints(0)
                Dim EndP As Point = GetMultiPhaseConnectionInsertionPoint(ParentGraphicalDisplay.ConnectionInsertionPoints, RelativePosition)
                Dim VectorP As New Point(EndP.X - StartP.X, EndP.Y - StartP.Y)
                ' The environment's spacing is added to the display's temporary spacing delta, and
                ' the sum is used for the preview.
                Dim SpacingP As Integer = SourceVeltaNoGraphicalElement.Environment.MultiPhaseSpacing + ParentGraphicalDisplay.TempDeltaMultiPhaseSpacing
                Dim OffSetP As New Point
                ' The vector is not normalised, so its length scales the preview. Example: start
                ' (0,0), end (2,0), spacing 5 and three phases (n=2) run the line to (20,0).
                OffSetP.X += VectorP.X * SpacingP * n
                OffSetP.Y += VectorP.Y * SpacingP * n
                Dim TempConnectionInsertionPoint As Point = StartP
                ' Points are structures, so offsetting this copy leaves StartP and the stored
                ' insertion point unchanged.
                TempConnectionInsertionPoint.Offset(OffSetP)

                GraphicalDisplayGraphics.DrawLine(ParentGraphicalDisplay.ElasticPen, GetPositionRelativeToGraphicalDisplay(StartP), GetPositionRelativeToGraphicalDisplay(TempConnectionInsertionPoint))
            Case 2
                Dim SpacingP As Integer = SourceVeltaNoGraphicalElement.Environment.MultiPhaseSpacing + ParentGraphicalDisplay.TempDeltaMultiPhaseSpacing
                Dim StartP1 As Point = ParentGraphicalDisplay.ConnectionInsertionPoints(0)
                Dim StartP2 As Point = ParentGraphicalDisplay.ConnectionInsertionPoints(1)
                Dim EndP As Point = GetMultiPhaseConnectionInsertionPoint(ParentGraphicalDisplay.ConnectionInsertionPoints, RelativePosition)

                ' Phase spacing comes from the first two clicks. Example: P1 (0,0), P2 (0,1) and
                ' spacing 10 give an offset of (0,10). With a horizontal end at (50,0), three
                ' phases draw (0,0)-(50,0), (0,10)-(50,10) and (0,20)-(50,20).
                Dim VectorP As New Point(StartP2.X - StartP1.X, StartP2.Y - StartP1.Y)
                Dim OffSetP As New Point
                OffSetP.X += VectorP.X * SpacingP
                OffSetP.Y += VectorP.Y * SpacingP
                ' The shift applied to the end of each line keeps only the component that runs
                ' across the leg from first point to cursor.
                Dim ThirdPointOffSet As Point = GetThirdPointOffSet(StartP1, EndP, OffSetP)
                For i = 0 To n
                    ' Each pass draws one phase and then moves both ends by their own shift for
                    ' the next phase.
                    GraphicalDisplayGraphics.DrawLine(ParentGraphicalDisplay.ElasticPen, GetPositionRelativeToGraphicalDisplay(StartP1), GetPositionRelativeToGraphicalDisplay(EndP))
                    StartP1.Offset(OffSetP)
                    EndP.Offset(ThirdPointOffSet)
                Next
            Case 3
                Dim ElasticPoints As List(Of Point) = GetFinalMultiPhaseCoordinates(ParentGraphicalDisplay.ConnectionMultiPhaseNumber, ParentGraphicalDisplay.ConnectionInsertionPoints, RelativePosition)
                ' The points come in start/end pairs, 2*(n+1) entries in all, so i+1 is always
                ' inside the list.
                For i = 0 To ElasticPoints.Count - 1 Step 2
                    GraphicalDisplayGraphics.DrawLine(ParentGraphicalDisplay.ElasticPen, GetPositionRelativeToGraphicalDisplay(ElasticPoints(i)), GetPositionRelativeToGraphicalDisplay(ElasticPoints(i + 1)))
                Next
        End Select
    End Sub
    '########################################################################
    Public Function IsMultiphaseEndLineIsOrthogonal() As Boolean
        ' At least four points are needed. The third and fourth points share X or Y when the end
        ' leg is orthogonal.
        If ParentGraphicalDisplay.ConnectionInsertionPoints.Count >= 4 Then
            Dim Point3 As Point = ParentGraphicalDisplay.ConnectionInsertionPoints(2)
            Dim Point4 As Point = ParentGraphicalDisplay.ConnectionInsertionPoints(3)
            If Point3.X = Point4.X Or Point3.Y = Point4.Y Then Return True
        End If
        Return False
    End Function
    '########################################################################
    Public Function GetConnectionInsertionPoint(RelativePosition As Point) As Point
        Dim ConnectionInsertionPoint As Point
        ' A phase number of 1 means a single-phase connection; any other value takes the
        ' multi-phase rules.
        Select Case ParentGraphicalDisplay.ConnectionMultiPhaseNumber
            Case 1
                ' A single-phase point is only snapped; multi-phase points follow the click rules.
                ConnectionInsertionPoint = SourceVeltaNoGraphicalElement.GetPointSnappedToGrid(RelativePosition, 1)
            Case Else
                ' The points already on the display decide which multi-phase rule applies to this
                ' click.
                ConnectionInsertionPoint = GetMultiPhaseConnectionInsertionPoint(ParentGraphicalDisplay.ConnectionInsertionPoints, RelativePosition)
        End Select
        Return ConnectionInsertionPoint
    End Function
    '########################################################################
    Public Function GetMultiPhaseConnectionInsertionPoint(ByVal ExistingPoints As List(Of Point), ByVal RelativePosition As Point) As Point
        Dim ReturnPoint As New Point
        Dim n As Integer = ParentGraphicalDisplay.ConnectionMultiPhaseNumber - 1
        Dim Spacing As Integer = SourceVeltaNoGraphicalElement.Environment.MultiPhaseSpacing

        ' The count is how many points are already placed: the first, second and fourth clicks are
        ' snapped, the third is constrained, and a count of four or more returns (0,0).
        Select Case ExistingPoints.Count
            Case 0, 1
                ReturnPoint = SourceVeltaNoGraphicalElement.GetPointSnappedToGrid(RelativePosition, 1)
            Case 2
                Dim StartP1 As Point = ExistingPoints(0)
                Dim StartP2 As Point = ParentGraphicalDisplay.ConnectionInsertionPoints(1)
                Dim VectorP As New Point(StartP2.X - StartP1.X, StartP2.Y - StartP1.Y)
                ' The third point is put on the vertical or horizontal line through the first
                ' point, without grid snapping. Example: first point (0,0) and cursor (3,7) give
                ' (0,7).
                ReturnPoint = GetOrthogonalPoint(StartP1, RelativePosition)
            Case 3
                ReturnPoint = SourceVeltaNoGraphicalElement.GetPointSnappedToGrid(RelativePosition, 1)
        End Select
        Return ReturnPoint
    End Function
    '########################################################################
    Private Function GetThirdPointOffSet(ByVal FirstPoint As Point, ByVal ThirdPoint As Point, ByVal FirstPointOffSet As Point) As Point
        Dim ReturnPoint As New Point
        ' When first and third points share X the leg is vertical and only the X part of the phase
        ' offset is kept; otherwise only Y. Example: offset (0,10), first (0,0), third (50,0)
        ' gives (0,10).
        Select Case FirstPoint.X = ThirdPoint.X
            Case True
                ReturnPoint.X = FirstPointOffSet.X
            Case False
                ReturnPoint.Y = FirstPointOffSet.Y
        End Select
        Return ReturnPoint
    End Function

    ''' <summary>
    ''' This snaps the input onto the horizontal or vertical line through the base, following the
    ''' axis of larger movement. A tie goes vertical. Example: base (0,0) and input (3,7) give
    ''' (0,7); input (7,3) gives (7,0).
    ''' </summary>
    Private Function GetOrthogonalPoint(ByVal BasePosition As Point, ByVal InputPosition As Point) As Point
        Dim dX As Integer = Math.Abs(BasePosition.X - InputPosition.X)
        Dim dY As Integer = Math.Abs(BasePosition.Y - InputPosition.Y)
        Dim ReturnPoint As New Point
        Select Case dX <= dY
            Case True
                ReturnPoint.X = BasePosition.X
                ReturnPoint.Y = InputPosition.Y
            Case False
                ReturnPoint.Y = BasePosition.Y
                ReturnPoint.X = InputPosition.X
        End Select
        Return ReturnPoint
    End Function

    '########################################################################
    Public Function ResetDeltaAccordingToRatio(ByVal Ratio As Double, ByVal Delta As Point) As Point
        ' A ratio of -1 is a marker: with Shift held it becomes a 1:1 ratio, otherwise the delta
        ' is returned untouched.
        If Ratio = -1 Then
            If My.Computer.Keyboard.ShiftKeyDown Then
                Ratio = 1
            Else
                Return Delta
            End If
        End If
        Dim ReturnPoint As New Point
        ' The delta is first reduced to its dominant axis, and the other axis is rebuilt from the
        ' ratio with Delta's original sign. Example, ratio 1: (10,4) reduces to (10,0) and becomes
        ' (10,10); (3,-8) reduces to (0,-8) and becomes (8,-8). With ratio 2, (10,4) becomes
        ' (10,5).
        Dim OrthogonalPoint As Point = GetOrthogonalPoint(New Point, Delta)
        ' A zero on either axis of Delta divides 0 by 0, which gives NaN. Converting that to
        ' Integer throws, so the catch returns the empty point (0,0). A ratio of 0 also ends here.
        Try
            Select Case OrthogonalPoint.X = 0
                Case True
                    ReturnPoint = New Point(Math.Abs(OrthogonalPoint.Y * Ratio) * (Delta.X / Math.Abs(Delta.X)), OrthogonalPoint.Y)
                Case False
                    ReturnPoint = New Point(OrthogonalPoint.X, Math.Abs(OrthogonalPoint.X / Ratio) * (Delta.Y / Math.Abs(Delta.Y)))
            End Select
        Catch ex As Exception

        End Try

        Return ReturnPoint
    End Function
    '########################################################################
    Private Function GetFinalMultiPhaseCoordinates(ByVal ConnectionMultiPhaseNumber As Integer, ByVal ExistingConnectionPoints As List(Of Point), Optional ByVal RelativePosition As Point = Nothing) As List(Of Point)
        ' As in the preview, n is the index of the last phase, and the list gets a start and an
        ' end point for each of the n+1 phases.
        Dim n As Integer = ConnectionMultiPhaseNumber - 1
        Dim Spacing As Integer = SourceVeltaNoGraphicalElement.Environment.MultiPhaseSpacing + ParentGraphicalDisplay.TempDeltaMultiPhaseSpacing
        Dim ReturnList As New List(Of Point)

        ' At least three points must exist; DrawMultiPhaseElastic calls this only when exactly
        ' three are placed.
        Dim StartP1 As Point = ExistingConnectionPoints(0)
        Dim StartP2 As Point = ExistingConnectionPoints(1)
        Dim StartP3 As Point = ExistingConnectionPoints(2)

        Dim EndP3 As Point
        ' Once the fourth point is placed it is used; before that the cursor position stands as
        ' the fourth point.
        If ExistingConnectionPoints.Count = 4 Then
            EndP3 = ExistingConnectionPoints(3)
        Else
            EndP3 = RelativePosition
        End If

        ' The first two clicks set the direction of the shift between phase starts.
        Dim VectorP12 As New Point(StartP2.X - StartP1.X, StartP2.Y - StartP1.Y)
        Dim OffSetP12 As New Point
        OffSetP12.X += VectorP12.X * Spacing
        OffSetP12.Y += VectorP12.Y * Spacing

        ' The leg from the third point to the fourth sets the shift between phase ends; like the
        ' start shift it is not normalised, so a fourth point two units away doubles the end
        ' spacing.
        Dim VectorP34 As New Point(EndP3.X - StartP3.X, EndP3.Y - StartP3.Y)
        Dim OffSetP34 As New Point
        OffSetP34.X += VectorP34.X * Spacing
        OffSetP34.Y += VectorP34.Y * Spacing

        ' Example: points (0,0), (0,1), (50,0) and (50,1), spacing 10, three phases give the pairs
        ' (0,0)-(50,0), (0,10)-(50,10) and (0,20)-(50,20).
        For i = 0 To n
            ReturnList.Add(StartP1)
            ReturnList.Add(StartP3)
            StartP1.Offset(OffSetP12)
            StartP3.Offset(OffSetP34)
        Next

        Return ReturnList
    End Function
    '########################################################################
    Public Overridable Function GetPointSnappedToGrid(ByVal SourcePosition As Point, ByVal ZoomRatio As Single, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As Point
        ' Pixel position to snapped object units and back to pixels, so the result sits on the
        ' grid as displayed. Y comes back bottom-up: with the conversion examples above, (120,370)
        ' returns as (120,230).
        Dim ScaledMousePosition As Point = GetScaledMousePosition(SourcePosition)
        Return GetPositionRelativeToGraphicalDisplay(ScaledMousePosition)
    End Function
    '########################################################################
    Private Function GetScaledSelectionArea(ByVal FirstCorner As Point, ByVal SecondCorner As Point) As Rectangle
        Try
            Dim ReturnRectangle As New Rectangle
            ' Snapping is turned off so the box matches the area actually dragged.
            Dim NewFirstCorner As Point = GetScaledMousePosition(FirstCorner, False)
            Dim NewSecondCorner As Point = GetScaledMousePosition(SecondCorner, False)
            ReturnRectangle.X = NewFirstCorner.X
            ReturnRectangle.Y = NewFirstCorner.Y
            ' Width and Height are plain differences, so dragging towards smaller X or Y gives
            ' negative values. Example: corners converting to (50,100) and (20,40) give X 50, Y
            ' 100, width -30, height -60.
            ReturnRectangle.Width = NewSecondCorner.X - NewFirstCorner.X
            ReturnRectangle.Height = NewSecondCorner.Y - NewFirstCorner.Y
            Return ReturnRectangle
        Catch Ex As Exception
            Return New Rectangle
        End Try

    End Function
    '########################################################################
    Public Sub SelectWithSelectionArea(ByVal FirstCorner As Point, ByVal SecondCorner As Point)
        ' Only a graphical object can run the area hit test; other elements leave the selection
        ' unchanged.
        If SourceVeltaNoGraphicalObject Is Nothing Then Exit Sub
        ' A first corner at (0,0) counts as no drag having started.
        If FirstCorner.IsEmpty Then Exit Sub
        Dim SelectionArea As Rectangle = GetScaledSelectionArea(FirstCorner, SecondCorner)
        Dim HitTestedGraphicalContextDictionaryList As VeltaNoDictionaryList = Nothing
        ' The list is Nothing before this call and is read right after it, so SelectionAreaHitTest
        ' must fill it in.
        SourceVeltaNoGraphicalObject.SelectionAreaHitTest(GraphicalContext, SelectionArea, ParentGraphicalDisplay.GetView.ShowEmptyAttributeNames, HitTestedGraphicalContextDictionaryList)
        Dim ParentVeltaNoUI As VeltaNoInterfaces.IVeltaNoUI = ParentGraphicalDisplay.GetView.ParentVeltaNoUI
        Dim FirstGraphicalEditorItem As VeltaNoGraphicalEditorItem = Nothing
        ' The in-process flag is raised only around the batch of adds and lowered once they are
        ' done.
        ParentGraphicalDisplay.GetView.ParentVeltaNoForm.SelectionAreaInProcess = True
        ' The form's selection is emptied before the hits are added.
        ParentGraphicalDisplay.GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()

        ' Each hit context ends with the element that was hit. The first hit replaces the
        ' selection and later hits add to it.
        For i As Integer = 0 To HitTestedGraphicalContextDictionaryList.Count - 1
            Dim HitTestedGraphicalContextDictionary As VeltaNoDictionary = HitTestedGraphicalContextDictionaryList(i)
            Dim VeltaNoGraphicalElement As VeltaNoGraphicalElement = CType(HitTestedGraphicalContextDictionary.List(HitTestedGraphicalContextDictionary.Count - 1), VeltaNoGraphicalElement)
            ' Each hit gets its own item and context, and the constructor may shorten that context
            ' when the hit is a layout instance inside an assembly.
            FirstGraphicalEditorItem = New VeltaNoGraphicalEditorItem(VeltaNoGraphicalElement, ParentGraphicalDisplay, HitTestedGraphicalContextDictionary)
            If i = 0 Then
                ' The first hit is added without DontClearSelection and each later one with it
                ' set, so the hits add up into one selection.
                ParentVeltaNoUI.AddToSelectedItems(FirstGraphicalEditorItem, True)
            Else
                ParentVeltaNoUI.AddToSelectedItems(FirstGraphicalEditorItem, True, DontClearSelection:=True)
            End If
        Next

        ' Despite its name, the variable holds the item built last. If nothing was hit, this item
        ' stands in for it.
        If FirstGraphicalEditorItem Is Nothing Then
            FirstGraphicalEditorItem = Me
        Else
            ' When something inside was hit, the container itself is dropped so only the inner
            ' elements stay selected.
            ParentVeltaNoUI.RemoveFromSelectedItems(SourceVeltaNoObject, True)
        End If
        ParentGraphicalDisplay.GetView.ParentVeltaNoForm.SelectionAreaInProcess = False

        ' An empty selection falls back to this item.
        If ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 0 Then Me.Selected = True

        ' The UI is updated once for the whole batch, from the last item built or from this item
        ' when nothing was hit.
        ParentVeltaNoUI.SetUIAfterMultiSelect(FirstGraphicalEditorItem, ParentGraphicalDisplay.GetView)
    End Sub
    '########################################################################
    Private Function IsItemSelected() As Boolean
        ' Only graphical editor items are counted here, whereas SelectedIndirect accepts any UI
        ' item with the same source.
        For Each IVeltaNoUIItem As VeltaNoInterfaces.IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedVeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(IVeltaNoUIItem, VeltaNoGraphicalEditorItem)
            If SelectedVeltaNoGraphicalEditorItem IsNot Nothing Then
                If SelectedVeltaNoGraphicalEditorItem.SourceVeltaNoObject Is Me.SourceVeltaNoObject Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    '########################################################################
    ''Added May 2011: currently only used from graphical objects in LibraryEditor.
    Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements VeltaNoInterfaces.IVeltaNoGraphicalEditorItem.CloseUserFunctionCall, IVeltaNoMenuCaller.CloseUserFunctionCall
        ' Forwarded to the session's shared handler; InitialiseUserFunctionCall below opens calls
        ' through the same session.
        VeltaNoSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)
    End Sub
    '########################################################################
    Public Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False) Implements VeltaNoInterfaces.IVeltaNoGraphicalEditorItem.ExecuteFunctionCall, IVeltaNoMenuCaller.ExecuteFunctionCall
        'Note: MultiItems called is included in the case as well
        Select Case RibbonItem.FunctionCall
            ' Any function call not listed here matches no case and does nothing in this method.
            Case "Save"
                Save()
                CloseUserFunctionCall("Save")
            Case "SaveAs"
                SaveAs()
                CloseUserFunctionCall("SaveAs")
            Case "Close"
                Close()
                CloseUserFunctionCall("Close")
            Case "Paste"
                ' Paste is handed to the display, and no close call is made for it here.
                ParentGraphicalDisplay.InitialiseGraphicalDisplayPaste()

            Case "AssignToLocation"
                ' Each assignment command is opened on the session with its name, run, then closed
                ' with the same name.
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("AssignToLocation")
                AssignLocationToWorkObject()
                CloseUserFunctionCall(RibbonItem.FunctionCall)

            Case "AssignToFunction"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("AssignToFunction")
                AssignFunctionToWorkObject()
                CloseUserFunctionCall(RibbonItem.FunctionCall)

            Case "UnassignFromLocation"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("UnassignFromLocation")
                UnassignWorkObjectFromLocation()
                CloseUserFunctionCall(RibbonItem.FunctionCall)

            Case "AssignFromCatalogue"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("AssignFromCatalogue")
                AssignFromCatalogue()
                CloseUserFunctionCall(RibbonItem.FunctionCall, True) ''only parts tab affected

            Case cstAssignFromCatalogueForLayout
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall(cstAssignFromCatalogueForLayout)
                AssignFromCatalogueForLayout()
                CloseUserFunctionCall(RibbonItem.FunctionCall)

        End Select
    End Sub
    '########################################################################
    Private Sub UnassignWorkObjectFromLocation()
        ' The package and lock checks run on this item only. After confirmation, every selected
        ' block is unlinked from its location.
        If SourceVeltaNoGraphicalElement Is Nothing Then Exit Sub
        ' A package environment blocks the change before the revision lock is even checked.
        If SourceVeltaNoGraphicalElement.RootObject.Environment.IsPackage Then
            VeltaNoGlobalStuff.Session.ShowMessage(SourceVeltaNoGraphicalElement.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        Else
            ' Only a complete revision lock stops the change; any other lock status lets it go on.
            If SourceVeltaNoGraphicalElement.IsObjectRevisionLocked(SourceVeltaNoGraphicalElement.RootObject.ConfigurationTools, False) = VeltaNoBaseObject.RevisionLockStatuses.CompletellyRevisionLocked Then
                SourceVeltaNoGraphicalElement.Session.ShowMessage(SourceVeltaNoGraphicalElement.RootObject.DisplayedLabel & " is revision locked.  Can't unassign from location.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If
        Dim Answer As DialogResult = VeltaNoGlobalStuff.Session.ShowMessage("You are about to unassign one or more components from their location." &
                         "<br><br><strong>If these components were placed on a panel layout, they will be removed from it.</strong>" &
                         "<br><br>Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
        ' Any answer other than Yes, including closing the box, leaves every location link
        ' untouched.
        If Answer <> DialogResult.Yes Then Exit Sub


        Dim SelectedItems As VeltaNoSelectedUIItemList = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems
        ' The walk goes backwards so that an entry dropped from the selection during unlinking
        ' would not shift entries still to visit.
        For i As Integer = SelectedItems.Count - 1 To 0 Step -1
            ' Entries that are not work blocks, or whose work object has no location, are skipped.
            Dim WorkBlock As VeltaNoWorkBlock = TryCast(SelectedItems.InnerList.Item(i).SourceVeltaNoObject, VeltaNoWorkBlock)
            If WorkBlock IsNot Nothing Then
                If WorkBlock.RepresentedWorkObject IsNot Nothing Then
                    If WorkBlock.RepresentedWorkObject.LocatedIn IsNot Nothing Then
                        WorkBlock.RepresentedWorkObject.UnlinkFrom(WorkBlock.RepresentedWorkObject.LocatedIn)
                    End If
                End If
            End If
        Next
        ' The ribbon is rebuilt once, after all the selected blocks have been processed.
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub
    '########################################################################
    Private Sub Close()
        ' Answer stays DialogResult.None when nothing changed, so the object is still removed.
        ' Only Cancel keeps it open.
        Dim Answer As DialogResult
        ' An unchanged object is closed without any prompt.
        If SourceVeltaNoObject.ObjectHasChanged Then
            Answer = GetView.ParentVeltaNoUI.ShowMessage("Save changes for " & SourceVeltaNoObject.DisplayedLabel & "?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If Answer = Windows.Forms.DialogResult.Yes Then
                Save(True)
            End If
        End If
        If Answer <> DialogResult.Cancel Then
            ' Closing here means detaching the source object from its parent.
            SourceVeltaNoObject.RemoveParent(SourceVeltaNoObject.Parent)
        End If

    End Sub
    '########################################################################
    Private Sub Save(Optional ByVal Overwrite As Boolean = False)
        If SourceVeltaNoGraphicalIO IsNot Nothing Then
            ' An IO symbol can be saved only when it is the display's root, not from inside
            ' another block.
            If ParentGraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject IsNot SourceVeltaNoObject Then
                VeltaNoGlobalStuff.Session.ShowMessage("You can not save a graphical IO symbol in context.<br><br>Open the block in edition mode to save it. (Home tab/Open block)", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        ' Connection positions are captured before the save so they can be written back
        ' afterwards.
        Dim SourceConnection As VeltaNoConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        ' For anything that is not a connection both stay at (0,0).
        Dim OriginalPosition As Point
        Dim OriginalPoint1Position As Point
        If SourceConnection IsNot Nothing Then
            OriginalPosition = SourceConnection.Position.StoredPosition
            OriginalPoint1Position = SourceConnection.Point1.StoredPosition
        End If
        Dim SourceLibraryFolder As VeltaNoLibraryFolder = Nothing
        Dim AlreadyInLibrary As Boolean = False
        Dim VeltaNoEditorForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)
        ' Layout blocks, title blocks and layout instances skip the folder prompt; other objects
        ' are asked only when the current library does not already hold them.
        If ShouldAskForLibraryFolder() Then
            If VeltaNoEditorForm IsNot Nothing Then
                ' This reaches the library editor's current library through the editor form, so
                ' both must exist whenever the folder prompt applies.
                AlreadyInLibrary = VeltaNoEditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.IsGraphicalObjectInLibrary(Me.SourceVeltaNoGraphicalObject)
                If Not AlreadyInLibrary Then
                    ParentGraphicalDisplay.GetView.ParentVeltaNoForm.ShowMessage(SourceVeltaNoObject.Session.Messages.GetMessage("VeltaNoGraphicalEditorItem_Save"))
                    SourceLibraryFolder = VeltaNoEditorForm.AskForLibraryFolder()
                End If
            End If
        End If

        ''Agost 2011: store angle
        Dim SourceAngle As String = "0"
        ' The angle is read as text before the save, defaulting to "0" when the class or its Angle
        ' property is missing, and written back once the save and refresh are done.
        If SourceVeltaNoGraphicalElement.Class IsNot Nothing Then
            Dim AnglePropertyDefinition As VeltaNoPropertyDefinition = SourceVeltaNoGraphicalElement.Class.GetPropertyDefinitionByName("Angle")
            If AnglePropertyDefinition IsNot Nothing Then
                SourceAngle = AnglePropertyDefinition.GetValue(SourceVeltaNoGraphicalElement)
            End If
        End If

        ' SuspendRefresh is raised here and lowered at the end of the method.
        SourceVeltaNoGraphicalElement.Session.SuspendRefresh = True
        Dim ObjectHasBeenSaved As Boolean = False
        Dim SourceVeltaNoWorkObject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        If SourceVeltaNoWorkObject IsNot Nothing Then
            ' The return value records whether the save happened and decides the library update
            ' below.
            ObjectHasBeenSaved = SourceVeltaNoWorkObject.Save(Overwrite,,)
            If SourceVeltaNoGraphicalObject IsNot Nothing Then
                Dim RootWorkObject As VeltaNoWorkObject = SourceVeltaNoGraphicalObject.RootWorkObject
                ' After the save, the validation status of the graphical object's root work object
                ' is reset.
                RootWorkObject.ResetValidationStatus(Nothing, Nothing)
            End If
            ' This refresh runs even when Save returned False. It may swap the source element,
            ' which is why the connection is cast again below.
            Refresh()

        End If
        ' The cast is repeated because Refresh may have replaced the source object.
        SourceConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        If SourceConnection IsNot Nothing Then
            SourceConnection.Position.StoredPosition = OriginalPosition
            SourceConnection.Point1.StoredPosition = OriginalPoint1Position
        End If
        ' Library registration happens only after a successful save. The folder stays Nothing when
        ' the object was already in the library.
        If ObjectHasBeenSaved Then
            If VeltaNoEditorForm IsNot Nothing Then
                VeltaNoEditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.ReplaceOrAddGraphicalObject(Me.SourceVeltaNoGraphicalObject, SourceLibraryFolder)
            End If
        End If
        ' The angle is written to the element held after Refresh, so a refreshed instance gets the
        ' angle captured before the save.
        If SourceVeltaNoGraphicalElement.Class IsNot Nothing Then
            Dim AnglePropertyDefinition As VeltaNoPropertyDefinition = SourceVeltaNoGraphicalElement.Class.GetPropertyDefinitionByName("Angle")
            If AnglePropertyDefinition IsNot Nothing Then
                AnglePropertyDefinition.SetValue(SourceVeltaNoGraphicalElement, SourceAngle)
            End If
        End If
        ' No exit comes between raising SuspendRefresh and this line, so once the IO check is
        ' passed it is lowered on every normal path.
        SourceVeltaNoGraphicalElement.Session.SuspendRefresh = False
    End Sub
    '########################################################################
    Private Sub SaveAs()
        ' Same guard as Save: an IO symbol must be the display's root to be saved under a new
        ' name.
        If SourceVeltaNoGraphicalIO IsNot Nothing Then
            If ParentGraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject IsNot SourceVeltaNoObject Then
                VeltaNoGlobalStuff.Session.ShowMessage("You can not save a graphical IO symbol in context.<br><br>Open the block in edition mode to save it. (Home tab/Open block)", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        Dim SourceConnection As VeltaNoConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        Dim OriginalPosition As Point
        Dim OriginalPoint1Position As Point
        If SourceConnection IsNot Nothing Then
            OriginalPosition = SourceConnection.Position.StoredPosition
            OriginalPoint1Position = SourceConnection.Point1.StoredPosition
        End If
        Dim SourceLibraryFolder As VeltaNoLibraryFolder = Nothing
        Dim VeltaNoEditorForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)
        ' Unlike Save, the folder is asked for every time, without checking whether the object is
        ' already in the library.
        If ShouldAskForLibraryFolder() Then
            Dim AlreadyInLibrary As Boolean = False
            If VeltaNoEditorForm IsNot Nothing Then
                ParentGraphicalDisplay.GetView.ParentVeltaNoForm.ShowMessage(SourceVeltaNoObject.Session.Messages.GetMessage("VeltaNoGraphicalEditorItem_Save"))
                SourceLibraryFolder = VeltaNoEditorForm.AskForLibraryFolder()
            End If
        End If

        Dim SourceVeltaNoWorkObject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        Dim ObjectHasBeenSaved As Boolean = False
        If SourceVeltaNoWorkObject IsNot Nothing Then
            ' Unlike Save, the validation reset and Refresh run only when SaveAs reports success.
            ObjectHasBeenSaved = SourceVeltaNoWorkObject.SaveAs()
            If ObjectHasBeenSaved Then
                If SourceVeltaNoGraphicalObject IsNot Nothing Then
                    Dim RootWorkObject As VeltaNoWorkObject = SourceVeltaNoGraphicalObject.RootWorkObject
                    RootWorkObject.ResetValidationStatus(Nothing, Nothing)
                End If

                Refresh()
            End If
        End If
        ' Cast again after the possible refresh, then the positions captured before the save are
        ' written back.
        SourceConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        If SourceConnection IsNot Nothing Then
            SourceConnection.Position.StoredPosition = OriginalPosition
            SourceConnection.Point1.StoredPosition = OriginalPoint1Position
        End If
        If ObjectHasBeenSaved Then
            If VeltaNoEditorForm IsNot Nothing Then
                VeltaNoEditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.ReplaceOrAddGraphicalObject(Me.SourceVeltaNoGraphicalObject, SourceLibraryFolder)
            End If
        End If
        ' SaveAs does not raise SuspendRefresh itself; this line sets it to False whatever its
        ' value was.
        SourceVeltaNoGraphicalElement.Session.SuspendRefresh = False
        ' The library editor is refreshed only when a folder was chosen.
        If SourceLibraryFolder IsNot Nothing Then
            SourceLibraryFolder.ParentLibrary.ParentLibraryEditor.Refresh()
        End If
    End Sub
    '########################################################################
    Private Function ShouldAskForLibraryFolder() As Boolean
        ' The first matching case wins. Layout blocks, title blocks and layout instances never ask
        ' for a folder.
        Select Case True
            Case SourceLayoutBlock IsNot Nothing
                Return False
            Case SourceTitleBlock IsNot Nothing
                Return False
            Case SourceLayoutInstance IsNot Nothing
                Return False
            Case Else
                Return True
        End Select
    End Function
    '########################################################################
    Private Sub AssignFromCatalogue()
        ' The package and revision-lock checks look at this item's root object only. The choice is
        ' then applied to every selected block.
        Dim SourceVeltaNoWorkBlock As VeltaNoWorkBlock = TryCast(SourceVeltaNoObject, VeltaNoWorkBlock)
        ' Only work blocks have a catalogue part, so any other source leaves the command with no
        ' effect.
        If SourceVeltaNoWorkBlock Is Nothing Then Exit Sub
        ' When the block has no root object, the package and revision checks are skipped.
        If Not SourceVeltaNoWorkBlock.RootObject Is Nothing Then
            If SourceVeltaNoWorkBlock.RootObject.Environment.IsPackage Then
                VeltaNoGlobalStuff.Session.ShowMessage(SourceVeltaNoWorkBlock.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            Else
                If SourceVeltaNoWorkBlock.IsObjectRevisionLocked(SourceVeltaNoWorkBlock.RootObject.ConfigurationTools, False) = VeltaNoBaseObject.RevisionLockStatuses.CompletellyRevisionLocked Then
                    SourceVeltaNoWorkBlock.Session.ShowMessage("Can't assign a part number when the revision is closed.  Create a new revision for <strong>" & SourceVeltaNoWorkBlock.RootObject.DisplayedLabel & "</strong> to be able to assign a different part number.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            End If

        End If
        Dim SourceVeltaNoWorkObject As VeltaNoWorkObject = Nothing
        ' Nothing unless the block is a connector pin, which the case below tests.
        Dim SourceGraphicalConnectorPin As VeltaNoGraphicalConnectorPin = TryCast(SourceVeltaNoWorkBlock, VeltaNoGraphicalConnectorPin)
        ' The catalogue class comes from the owning object: a terminal junction uses its parent
        ' terminal, a pin uses its parent connector, and anything else uses the represented
        ' object.
        Select Case True
            Case TypeOf SourceVeltaNoWorkBlock Is VeltaNoGraphicalTerminalJunction
                Dim VeltaNoTerminalJunction As VeltaNoTerminalJunction = TryCast(SourceVeltaNoWorkBlock.RepresentedWorkObject, VeltaNoTerminalJunction)
                If VeltaNoTerminalJunction Is Nothing Then Exit Sub
                SourceVeltaNoWorkObject = VeltaNoTerminalJunction.ParentTerminal
            Case SourceGraphicalConnectorPin IsNot Nothing
                If Not SourceGraphicalConnectorPin.RepresentedPin Is Nothing Then
                    If Not SourceGraphicalConnectorPin.RepresentedPin.ParentConnector Is Nothing Then
                        SourceVeltaNoWorkObject = SourceGraphicalConnectorPin.RepresentedPin.ParentConnector
                    End If
                End If
            Case Else
                SourceVeltaNoWorkObject = SourceVeltaNoWorkBlock.RepresentedWorkObject
        End Select

        ' No owning object could be resolved, so there is no class to open the catalogue for.
        If SourceVeltaNoWorkObject Is Nothing Then Exit Sub
        ' The catalogue query is taken from the class of this item's target object.
        Dim Query As VeltaNoExplorerQuery = SourceVeltaNoWorkObject.Class.ExplorerQueries()("Catalogue")
        ' The explorer opens on that class, and its result is the list of objects picked there.
        Dim SelectedCatalogObject As List(Of VeltaNoObject) = SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceVeltaNoWorkObject.Class, , , , Query)
        If SelectedCatalogObject Is Nothing OrElse SelectedCatalogObject.Count = 0 Then Exit Sub
        ' Only the first object chosen in the explorer is used.
        Dim CatalogueObject As VeltaNoWorkObject = TryCast(SelectedCatalogObject(0), VeltaNoWorkObject)
        If CatalogueObject Is Nothing Then
            VeltaNoGlobalStuff.Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim ProcessedVeltaNoWorkBlock As VeltaNoWorkBlock = Nothing
        ' Each selected block is resolved to its target object the same way as this item, and
        ' receives the one catalogue object chosen for this item's class.
        For Each SelectedUIItem As VeltaNoInterfaces.IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedWorkBlock As VeltaNoWorkBlock = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoWorkBlock)
            If SelectedWorkBlock Is Nothing Then Continue For


            Dim SelectedGraphicalConnectorPin As VeltaNoGraphicalConnectorPin = TryCast(SelectedWorkBlock, VeltaNoGraphicalConnectorPin)
            Select Case True
                Case TypeOf SelectedWorkBlock Is VeltaNoGraphicalTerminalJunction
                    Dim VeltaNoTerminalJunction As VeltaNoTerminalJunction = TryCast(SelectedWorkBlock.RepresentedWorkObject, VeltaNoTerminalJunction)
                    If VeltaNoTerminalJunction Is Nothing Then Continue For
                    SourceVeltaNoWorkObject = VeltaNoTerminalJunction.ParentTerminal
                Case SelectedGraphicalConnectorPin IsNot Nothing
                    ' Reset first so a pin without a connector cannot reuse the target found for
                    ' the previous entry.
                    SourceVeltaNoWorkObject = Nothing
                    If Not SelectedGraphicalConnectorPin.RepresentedPin Is Nothing Then
                        If Not SelectedGraphicalConnectorPin.RepresentedPin.ParentConnector Is Nothing Then
                            SourceVeltaNoWorkObject = SelectedGraphicalConnectorPin.RepresentedPin.ParentConnector
                        Else
                            SourceVeltaNoWorkObject = Nothing
                        End If
                    End If
                Case Else
                    SourceVeltaNoWorkObject = SelectedWorkBlock.RepresentedWorkObject
            End Select


            ' Selected entries with no resolvable target are skipped and do not stop the loop.
            If SourceVeltaNoWorkObject Is Nothing Then Continue For
            If SourceVeltaNoWorkObject IsNot Nothing Then
                SourceVeltaNoWorkObject.AssignFromCatalogue(CatalogueObject)
                ProcessedVeltaNoWorkBlock = SelectedWorkBlock
            End If
        Next

        If GetView IsNot Nothing Then
            ' The ribbon is rebuilt once after all assignments, when the view and its UI are still
            ' present.
            If GetView.ParentVeltaNoUI IsNot Nothing Then GetView.ParentVeltaNoUI.SetRibbon()
        End If

    End Sub
    '########################################################################
    Private Sub AssignFromCatalogueForLayout()
        Dim SourceVeltaNoLayoutInstance As VeltaNoLayoutInstance = TryCast(SourceVeltaNoObject, VeltaNoLayoutInstance)
        If SourceVeltaNoLayoutInstance Is Nothing Then Exit Sub
        ' The catalogue class comes from this item's layout template, and the choice is applied to
        ' the template of every selected layout instance.
        Dim SourceVeltaNoWorkObject As VeltaNoWorkObject = SourceVeltaNoLayoutInstance.InstanceOf.ParentWorkObject
        ' A layout template with no parent work object has no class to query, so nothing is shown.
        If SourceVeltaNoWorkObject Is Nothing Then Exit Sub
        Dim Query As VeltaNoExplorerQuery = SourceVeltaNoWorkObject.Class.ExplorerQueries()("Catalogue")
        Dim SelectedCatalogObjects As List(Of VeltaNoObject) = SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceVeltaNoWorkObject.Class, , , , Query)
        If SelectedCatalogObjects Is Nothing OrElse SelectedCatalogObjects.Count = 0 Then Exit Sub
        Dim CatalogueObject As VeltaNoWorkObject = TryCast(SelectedCatalogObjects(0), VeltaNoWorkObject)
        If CatalogueObject Is Nothing Then
            VeltaNoGlobalStuff.Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The templates are collected in a first pass and assigned in a second pass.
        Dim LayoutTemplateList As VeltaNoDictionary = New VeltaNoDictionary()
        Dim VeltaNoView As VeltaNoView = TryCast(GetView, VeltaNoView)
        ' When the view is not a VeltaNoView, no templates are collected and nothing is assigned.
        If VeltaNoView IsNot Nothing Then
            For Each SelectedUIItem In VeltaNoView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                Dim SelectedVeltaNoLayoutInstance = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
                If SelectedVeltaNoLayoutInstance Is Nothing Then Continue For
                SourceVeltaNoWorkObject = SelectedVeltaNoLayoutInstance.InstanceOf.ParentWorkObject
                If SourceVeltaNoWorkObject IsNot Nothing Then LayoutTemplateList.Add(SourceVeltaNoWorkObject)
            Next
        End If

        For Each LayoutTemplate In LayoutTemplateList.List
            ' Each collected entry is a work object, since only ParentWorkObject values were
            ' added.
            CType(LayoutTemplate, VeltaNoWorkObject).AssignFromCatalogue(CatalogueObject)
        Next

    End Sub
    '########################################################################
    Private Sub AssignFunctionToWorkObject()
        ' The Functions query comes from the root object of this item's source.
        Dim Query As VeltaNoExplorerQuery = SourceVeltaNoObject.RootObject.ExplorerQueries()("Functions")
        Dim SelectedCatalogObject As List(Of ElviNo.VeltaNoObject) = SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceVeltaNoObject.RootObject, , , , Query)
        If SelectedCatalogObject Is Nothing OrElse SelectedCatalogObject.Count = 0 Then Exit Sub
        Dim FunctionToAssign As VeltaNoWorkObject = TryCast(SelectedCatalogObject(0), VeltaNoWorkObject)
        ' The first chosen object must exist and be of a Function class; otherwise nothing is
        ' assigned.
        If FunctionToAssign Is Nothing OrElse Not FunctionToAssign.Class.IsSubClassOf("Function") Then
            SourceVeltaNoObject.Session.ActiveUI.ShowMessage("The selected object must be a Function.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' No package or revision check is made here, unlike the location and catalogue commands.
        For Each SelectedUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedWorkBlock As VeltaNoWorkBlock = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoWorkBlock)

            If SelectedWorkBlock IsNot Nothing Then
                If SelectedWorkBlock.RepresentedWorkObject IsNot Nothing Then
                    SelectedWorkBlock.RepresentedWorkObject.AssignToFunction(FunctionToAssign)
                End If
            End If
        Next
    End Sub
    '########################################################################
    Private Sub AssignLocationToWorkObject()
        Dim SourceVeltaNoWorkBlock As VeltaNoWorkBlock = TryCast(SourceVeltaNoObject, VeltaNoWorkBlock)
        If SourceVeltaNoWorkBlock Is Nothing Then Exit Sub
        If Not SourceVeltaNoWorkBlock.RootObject Is Nothing Then
            If SourceVeltaNoWorkBlock.RootObject.Environment.IsPackage Then
                VeltaNoGlobalStuff.Session.ShowMessage(SourceVeltaNoWorkBlock.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            Else
                If SourceVeltaNoWorkBlock.IsObjectRevisionLocked(SourceVeltaNoWorkBlock.RootObject.ConfigurationTools, False) = VeltaNoBaseObject.RevisionLockStatuses.CompletellyRevisionLocked Then
                    SourceVeltaNoWorkBlock.Session.ShowMessage("Can't assign to a location when the revision is closed.  Create a new revision for <strong>" & SourceVeltaNoWorkBlock.RootObject.DisplayedLabel & "</strong> to be able to assign to a different location.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            End If
        End If
        ' The lock checks above apply to this item only. The chosen location is then applied to
        ' every selected block that represents a work object.
        Dim Query As VeltaNoExplorerQuery = SourceVeltaNoObject.RootObject.ExplorerQueries()("All Locations")
        ' The explorer opens on the root object with the All Locations query.
        Dim SelectedLocations As List(Of ElviNo.VeltaNoObject) = SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceVeltaNoObject.RootObject, , , , Query)
        If SelectedLocations Is Nothing OrElse SelectedLocations.Count = 0 Then Exit Sub
        Dim LocationItem As VeltaNoLocation = Nothing
        ' Only the first chosen object is used, and it must be a location.
        LocationItem = TryCast(SelectedLocations(0), VeltaNoLocation)
        If LocationItem Is Nothing Then
            SourceVeltaNoObject.Session.ActiveUI.ShowMessage("The selected object must be a location.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        For Each SelectedUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedWorkBlock As VeltaNoWorkBlock = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoWorkBlock)
            If SelectedWorkBlock IsNot Nothing Then
                If SelectedWorkBlock.RepresentedWorkObject IsNot Nothing Then
                    ' Every selected block that represents a work object is assigned to the same
                    ' location.
                    SelectedWorkBlock.RepresentedWorkObject.AssignToLocation(LocationItem)
                End If
            End If
        Next
        ' Refreshing the ribbon shows or hides Unassign from location after the change.
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub
    '########################################################################
    Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements VeltaNoInterfaces.IVeltaNoMenuCaller.GetRibbonTemplate
        ' When a template is passed in, the items are added to it, so several callers can build
        ' one ribbon.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        ' The source object adds its own items first; everything below edits that result.
        UIMenuAndRibbonTemplate = SourceVeltaNoObject.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        '' Nov. 2010: tout ce qui suit s'applique bien à SourceVeltaNoObject
        Dim SaveRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Save")
        ' When the graphical object itself was registered as the Save caller, this item takes its
        ' place, so Save runs through this class's ExecuteFunctionCall with its IO and library
        ' handling.
        If SaveRibbonItem IsNot Nothing Then
            For Each VeltaNoMenuCaller As VeltaNoInterfaces.IVeltaNoMenuCaller In SaveRibbonItem.CallerObjects
                ' Once CallerObjects has changed, the loop is left at once, so the enumeration
                ' never goes on over a modified collection.
                If VeltaNoMenuCaller Is Me.SourceVeltaNoObject Then
                    Dim VeltaNoPartObject As VeltaNoGraphicalObject = TryCast(VeltaNoMenuCaller, VeltaNoGraphicalObject)
                    If VeltaNoPartObject IsNot Nothing Then
                        ' Only a graphical object caller is swapped; for any other caller the loop
                        ' still stops at the first match.
                        SaveRibbonItem.CallerObjects.Remove(VeltaNoMenuCaller)
                        SaveRibbonItem.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
        End If
        ' Same caller swap as for Save.
        Dim SaveAsRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("SaveAs")
        If SaveAsRibbonItem IsNot Nothing Then
            For Each VeltaNoMenuCaller As VeltaNoInterfaces.IVeltaNoMenuCaller In SaveAsRibbonItem.CallerObjects
                If VeltaNoMenuCaller Is Me.SourceVeltaNoObject Then
                    Dim VeltaNoPartObject As VeltaNoGraphicalObject = TryCast(VeltaNoMenuCaller, VeltaNoGraphicalObject)
                    If VeltaNoPartObject IsNot Nothing Then
                        SaveAsRibbonItem.CallerObjects.Remove(VeltaNoMenuCaller)
                        SaveAsRibbonItem.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
        End If
        ' Same caller swap as for Save, so Close runs this item's save prompt.
        Dim CloseRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Close")
        If CloseRibbonItem IsNot Nothing Then
            For Each VeltaNoMenuCaller As VeltaNoInterfaces.IVeltaNoMenuCaller In CloseRibbonItem.CallerObjects
                If VeltaNoMenuCaller Is Me.SourceVeltaNoObject Then
                    Dim VeltaNoPartObject As VeltaNoGraphicalObject = TryCast(VeltaNoMenuCaller, VeltaNoGraphicalObject)
                    If VeltaNoPartObject IsNot Nothing Then
                        CloseRibbonItem.CallerObjects.Remove(VeltaNoMenuCaller)
                        CloseRibbonItem.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
        End If

        ''Nov. 2010
        Dim PasteRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Paste")
        ' Whoever added Paste, the only caller left is the display's root item.
        If PasteRibbonItem IsNot Nothing Then
            ' The loop runs backwards so removals do not shift entries still to be visited. Paste
            ' always goes to the root item.
            For i As Integer = PasteRibbonItem.CallerObjects.Count - 1 To 0 Step -1
                Dim FuncPasteVeltaNoMenuCaller As VeltaNoInterfaces.IVeltaNoMenuCaller = PasteRibbonItem.CallerObjects(i)
                PasteRibbonItem.CallerObjects.Remove(FuncPasteVeltaNoMenuCaller)
            Next
            ' The root item handles Paste through the display's paste initialisation.
            PasteRibbonItem.CallerObjects.Add(ParentGraphicalDisplay.RootGraphicalEditorItem)
        End If
        ' Only the root item rewrites the Delete callers, leaving a single caller instead of one
        ' per component.
        If ParentGraphicalDisplay.RootGraphicalEditorItem Is Me Then
            ''flag de "masterobject" pour éviter de créer autant de "delete" que de composants
            Dim DeleteRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Delete")
            ' All existing Delete callers are removed backwards, then the root item is added as
            ' the only one.
            If DeleteRibbonItem IsNot Nothing Then
                For i As Integer = DeleteRibbonItem.CallerObjects.Count - 1 To 0 Step -1
                    Dim DeleteVeltaNoMenuCaller As VeltaNoInterfaces.IVeltaNoMenuCaller = DeleteRibbonItem.CallerObjects(i)
                    DeleteRibbonItem.CallerObjects.Remove(DeleteVeltaNoMenuCaller)
                Next
                DeleteRibbonItem.CallerObjects.Add(ParentGraphicalDisplay.RootGraphicalEditorItem)
            End If
        End If
        Dim SourceVeltaNoWorkBlock As VeltaNoWorkBlock = TryCast(SourceVeltaNoObject, VeltaNoWorkBlock)
        ' Only a work block that represents a work object can get the assignment buttons below.
        If SourceVeltaNoWorkBlock IsNot Nothing Then
            If SourceVeltaNoWorkBlock.RepresentedWorkObject IsNot Nothing Then
                ' Blocks that are root objects, or that represent one, get no assignment buttons.
                If Not SourceVeltaNoWorkBlock.IsRootObject AndAlso Not SourceVeltaNoWorkBlock.RepresentedWorkObject.IsRootObject Then
                    ' Nested blocks and blocks with no catalogue route get no catalogue button.
                    If ShouldDisplayAssignFromCatalogueButton(SourceVeltaNoWorkBlock) Then
                        'Added for multi-select properties
                        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                        ' GetOrCreate returns any existing tab and section of that name, so all
                        ' assignment buttons share one section.
                        Dim HomeSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                        ' With this item as the caller, a click comes back to ExecuteFunctionCall
                        ' as AssignFromCatalogue.
                        Dim AssignFromCatalogueItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(, , "CatalogueLarge", VeltaNoRibbonItem.Sizes.LargeIcon, "Assign from catalogue", Me, "AssignFromCatalogue")
                    End If

                    ' Location buttons appear only when the represented object's class can be
                    ' located.
                    If Not SourceVeltaNoWorkBlock.IsRootObject AndAlso Not SourceVeltaNoWorkBlock.RepresentedWorkObject Is Nothing AndAlso SourceVeltaNoWorkBlock.RepresentedWorkObject.Class.CanBeLocated Then
                        ''Ajout Nov 2010: accès aux fonctions
                        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                        Dim HomeSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                        ' This item is the caller, so a click runs AssignLocationToWorkObject
                        ' through ExecuteFunctionCall.
                        Dim AssignToLocationItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(, , "PanelLarge", VeltaNoRibbonItem.Sizes.LargeIcon, "Assign to location", Me, "AssignToLocation")

                        ''Ajouté nov. 2010
                        If SourceVeltaNoWorkBlock.RepresentedWorkObject.LocatedIn IsNot Nothing Then
                            ' Unassign is offered only when the object is already located and its
                            ' class allows unlocating.
                            If SourceVeltaNoWorkBlock.RepresentedWorkObject.Class.CanBeUnlocated Then
                                Dim UnassignLocationItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(, , "UnassignFromLocation", VeltaNoRibbonItem.Sizes.LargeIcon, "Unassign from location", Me, "UnassignFromLocation")
                            End If
                        End If
                    End If

                    If Not SourceVeltaNoWorkBlock.IsRootObject AndAlso Not SourceVeltaNoWorkBlock.RepresentedWorkObject Is Nothing Then
                        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                        Dim HomeSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                        ' The caller here is the represented work object, not this item.
                        Dim AssignToFunctionlItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(, , "FunctionLarge", VeltaNoRibbonItem.Sizes.LargeIcon, "Assign to function", SourceVeltaNoWorkBlock.RepresentedWorkObject, "AssignToFunction")

                        ' Unassign functions is offered only when the object has at least one
                        ' associated function.
                        If SourceVeltaNoWorkBlock.RepresentedWorkObject.AssociatedFunctions.Count > 0 Then
                            Dim UnAssignFunctionItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(1, , "UnassignFunction", VeltaNoRibbonItem.Sizes.LargeIcon, "Unassign functions", SourceVeltaNoWorkBlock.RepresentedWorkObject, "UnassignFromFunction")
                        End If
                    End If
                End If
            End If
        End If

        Dim SourceVeltaNoLayoutInstance As VeltaNoLayoutInstance = TryCast(SourceVeltaNoObject, VeltaNoLayoutInstance)
        If SourceVeltaNoLayoutInstance IsNot Nothing AndAlso SourceVeltaNoLayoutInstance.InstanceOf IsNot Nothing Then
            ' The layout catalogue button needs a template whose parent work object has a
            ' catalogue ID property.
            If SourceVeltaNoLayoutInstance.InstanceOf.ParentWorkObject IsNot Nothing AndAlso SourceVeltaNoLayoutInstance.InstanceOf.ParentWorkObject.CatalogueIDProperty IsNot Nothing Then

                'Added for multi-select properties
                Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim HomeSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                '2016: Note: override possible in LibraryEditor ; case "AssignFromCatalogueForLayout"
                Dim AssignFromCatalogueItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(, , "CatalogueLarge", VeltaNoRibbonItem.Sizes.LargeIcon, "Assign from catalogue", Me, cstAssignFromCatalogueForLayout)
            End If
        End If
        If IsSelectedObjectTerminal() Then
            ' Explore terminal becomes the double-click action unless double-click already opens
            ' the terminal strip view.
            If UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick Is Nothing OrElse UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick.FunctionCall <> "OpenTerminalStripView" Then
                ' The junction must lead to its parent terminal before the explore button is
                ' built.
                If SourceGraphicalTerminalJunction.RepresentedJunction IsNot Nothing Then
                    If SourceGraphicalTerminalJunction.RepresentedJunction.ParentTerminal IsNot Nothing Then
                        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                        Dim HomeSection = HomeTab.GetOrCreateSection("OpenView")
                        Dim ExploreTerminalItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(1, , "ExploreTerminal", VeltaNoRibbonItem.Sizes.LargeIcon, "Explore terminal", SourceGraphicalTerminalJunction.RepresentedJunction, "ExploreTerminal")
                        ' The explore item becomes the double-click action, replacing any
                        ' double-click action other than the terminal strip view.
                        UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = ExploreTerminalItem
                    End If
                End If
            End If
        End If
        Return UIMenuAndRibbonTemplate
    End Function
    '########################################################################
    Private Function ShouldDisplayAssignFromCatalogueButton(ByVal SourceWorkBlock As VeltaNoWorkBlock) As Boolean
        ' These first checks mirror the ones around the call, so the function answers the same
        ' when called alone.
        If SourceWorkBlock Is Nothing OrElse SourceWorkBlock.RepresentedWorkObject Is Nothing Then Return False
        If SourceWorkBlock.IsRootObject OrElse SourceWorkBlock.RepresentedWorkObject.IsRootObject Then Return False
        Dim SourceGraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction = TryCast(SourceWorkBlock, VeltaNoGraphicalTerminalJunction)
        Dim SourcePin As VeltaNoGraphicalConnectorPin = TryCast(SourceWorkBlock, VeltaNoGraphicalConnectorPin)
        Select Case True
            ' The first matching case wins, so a block with a parent work block gets no button
            ' even if it is a junction or a pin.
            Case SourceWorkBlock.ParentWorkBlock IsNot Nothing
                Return False
            Case SourceGraphicalTerminalJunction IsNot Nothing
                Return True
            Case SourcePin IsNot Nothing
                Return True
            ' Any other block qualifies only when its work object has a catalogue ID property.
            Case SourceWorkBlock.RepresentedWorkObject.CatalogueIDProperty IsNot Nothing
                Return True
            Case Else
                Return False
        End Select
    End Function
    '########################################################################
    Private Function IsSelectedObjectTerminal() As Boolean
        ' This depends on this item, and only when exactly one item is selected.
        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return False
        ' A single selected item that is not this one still counts when this item's source is a
        ' terminal junction.
        If SourceGraphicalTerminalJunction IsNot Nothing Then Return True
        Return False
    End Function
    '########################################################################
    Public Function IsSelectedItemEditable() As Boolean
        ' The view must be a VeltaNoView; CType throws otherwise.
        Dim VeltaNoView As VeltaNoView = CType(GetView, VeltaNoView)
        ' The editor form is reached through the view, and without one nothing can be edited.
        Dim VeltaNoEditorForm As VeltaNoEditorForm = VeltaNoView.ParentVeltaNoEditorForm
        If VeltaNoEditorForm Is Nothing Then Return False
        ' The item is editable when the editor form has a graphical block or a grouping selected.
        If VeltaNoEditorForm.GetSelectedGraphicalBlock Is Nothing And VeltaNoEditorForm.GetSelectedGraphicalGrouping Is Nothing Then Return False
        Return True
    End Function
    '########################################################################
    Private Function IsSelectedObjectPLC() As Boolean
        ' This is true only for a single selected block whose represented object's class is a PLC
        ' subclass.
        Dim VeltaNoView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If VeltaNoView Is Nothing Then Return False
        If VeltaNoView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim WorkBlock As VeltaNoWorkBlock = TryCast(VeltaNoView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoWorkBlock)
        If WorkBlock Is Nothing Then Return False
        If WorkBlock.RepresentedWorkObject Is Nothing Then
            Return False
        Else
            If Not WorkBlock.RepresentedWorkObject.Class.IsSubClassOf("PLC") Then
                Return False
            End If
        End If
        Return True
    End Function
    '########################################################################
    Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements VeltaNoInterfaces.IVeltaNoGraphicalEditorItem.InitialiseUserFunctionCall, IVeltaNoMenuCaller.InitialiseUserFunctionCall
        ' Forwards to the session's shared handler and returns its answer unchanged.
        Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function
    '########################################################################
    Public Sub Remove() Implements IVeltaNoGraphicalEditorItem.Remove
        ' The root item is never removed. Selected is read before the references are cleared,
        ' because it reaches the view through the display.
        If ParentGraphicalDisplay Is Nothing OrElse ParentGraphicalDisplay.RootGraphicalEditorItem Is Me Then
            Exit Sub
        Else
            If Selected Then
                ' Selected is read while the display is still set, and the item is taken out of
                ' the form's list directly.
                ParentGraphicalDisplay.ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.Remove(Me)
            End If

            ' Clearing the WithEvents field also detaches the ObjectDeleted handler, and with the
            ' display gone GetView returns Nothing.
            _SourceVeltaNoGraphicalElement = Nothing
            _ParentGraphicalDisplay = Nothing
        End If
    End Sub
    '########################################################################
    Public Sub SetSelection() Implements IVeltaNoGraphicalEditorItem.SetSelection
        ' Ctrl-click on a selected item toggles it off, but only when more than one item is
        ' selected. A lone selection stays.
        If Selected AndAlso My.Computer.Keyboard.CtrlKeyDown AndAlso GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count > 1 Then
            GetView.ParentVeltaNoUI.RemoveFromSelectedItems(SourceVeltaNoObject, False)
            Exit Sub
        Else
            ' For Ctrl-click on a lone selection, or any click on an item already selected, this
            ' set is a no-op, because the setter leaves when the value does not change.
            Selected = True
            If SourceVeltaNoOPR IsNot Nothing Then
                ' An OPR becomes the navigation object only when it is the sole selection.
                If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 1 Then
                    GetView.ParentVeltaNoUI.SourceNavigationObject = SourceVeltaNoOPR
                End If
            End If
        End If
    End Sub
    '########################################################################
    Public Function IsPointWithinDisplayedArea(ByVal CurrentPoint As Point) As Boolean
        ' The result is bottom-up, but the range test is symmetric over 0..Height, so no flip is
        ' needed. Both edges count as inside.
        Dim PositionRelativeToGraphicalDisplay As Point = GetPositionRelativeToGraphicalDisplay(CurrentPoint)
        ' Example: on a display 800 pixels wide, X 800 is inside and X 801 is outside.
        If PositionRelativeToGraphicalDisplay.X < 0 OrElse PositionRelativeToGraphicalDisplay.X > ParentGraphicalDisplay.Width Then Return False
        If PositionRelativeToGraphicalDisplay.Y < 0 OrElse PositionRelativeToGraphicalDisplay.Y > ParentGraphicalDisplay.Height Then Return False
        Return True
    End Function
    '########################################################################
    Private Function GetAdjustedSourceElement(CurrentSourceGraphicalElement As VeltaNoGraphicalElement, ByRef CurrentContext As VeltaNoDictionary) As VeltaNoGraphicalElement
        ' Without a context there is no chain to look up, so the element is kept.
        If CurrentContext Is Nothing Then Return CurrentSourceGraphicalElement

        Dim SourceLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentSourceGraphicalElement, VeltaNoLayoutInstance)
        If SourceLayoutInstance Is Nothing Then Return CurrentSourceGraphicalElement
        ' With two entries or fewer there is no entry at Count-3, so the element is kept as it is.
        If CurrentContext.Count <= 2 Then Return CurrentSourceGraphicalElement

        ' The context ends with this element, so Count-3 is two entries above it. Example: [root,
        ' A, B, this] with Count 4 gives index 1, entry A.
        Dim ParentLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentContext.List(CurrentContext.Count - 3), VeltaNoLayoutInstance)
        If ParentLayoutInstance Is Nothing Then Return CurrentSourceGraphicalElement
        If ParentLayoutInstance.InstanceOf Is Nothing Then Return CurrentSourceGraphicalElement

        If Not ParentLayoutInstance.InstanceOf.ParentWorkObject Is Nothing AndAlso ParentLayoutInstance.InstanceOf.ParentWorkObject.IsAssembly Then
            ' The same index is removed twice because each call shortens the context by one, which
            ' drops the last two entries in turn.
            CurrentContext.Remove(CurrentContext.Count - 1)
            ' With the example above, the context shrinks to [root, A].
            CurrentContext.Remove(CurrentContext.Count - 1)
            ' The parent layout instance replaces this one as the item's element, matching the
            ' shortened context.
            Return ParentLayoutInstance
        End If
        Return CurrentSourceGraphicalElement
    End Function
    '########################################################################
    Private Sub _SourceVeltaNoGraphicalElement_ObjectDeleted(ByVal SourceObject As ElviNo.VeltaNoObject) Handles _SourceVeltaNoGraphicalElement.ObjectDeleted
        ' RefreshObject is asked for a replacement instance; when one exists the item keeps
        ' working with it.
        If _SourceVeltaNoGraphicalElement IsNot Nothing Then
            _SourceVeltaNoGraphicalElement = TryCast(_SourceVeltaNoGraphicalElement.RefreshObject(), VeltaNoGraphicalElement)
        End If
        ' With no replacement the item drops out of the selection, through the setter's guards.
        If _SourceVeltaNoGraphicalElement Is Nothing Then Selected = False
    End Sub
End Class
