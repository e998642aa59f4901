' Holds the interaction state of a graphical editor display and turns it into mode checks for
' mouse handling. Some values are stored here, such as drag deltas, paste offsets, click lists and
' drag flags. Others are worked out on each read from the parent view's editor form: its ribbon
' items, its current idle function and the first selected thumbnail item. A few properties
' (SourceOPRForInsertionProcess, PendingLayouts, SymbolsOnAxisPending) read and write the editor
' form rather than this display, so every display of one editor sees the same value.
' ProcessMouseMoveWithCapture uses these checks to choose between panning, text-width resizing,
' mouse-delta updates, auto-scroll, selection rectangle and hover hit-testing before it repaints.
Imports ElviNo.VeltaNoInterfaces
Imports WW.Math
Imports WW.Cad.Drawing.GDI

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl
    Implements IVeltaNoGraphicalDisplay


    ''' <summary>
    ''' Raw screen-pixel distance the mouse has moved since the click that started a left-button
    ''' drag. ProcessMouseMoveWithCapture sets it on every captured left-button move, before any
    ''' zoom is applied.
    ''' </summary>
    Private Property UnscaledAndUnadjustedMouseDelta As Point
        Get
            Return _UnscaledAndUnadjustedMouseDelta
        End Get
        Set(value As Point)
            _UnscaledAndUnadjustedMouseDelta = value
        End Set
    End Property
    ''' <summary>
    ''' Divides the raw drag delta by ZoomRatio, and CInt rounds half to even. For example, a raw
    ''' delta of (30, -15) at ZoomRatio 2 gives (15, -7.5), which becomes (15, -8).
    ''' </summary>
    Public ReadOnly Property ScaledAndUnadjustedMouseDelta As Point
        Get
            Return New Point(CInt(UnscaledAndUnadjustedMouseDelta.X / ZoomRatio), CInt(UnscaledAndUnadjustedMouseDelta.Y / ZoomRatio))
        End Get
    End Property
    Public Property MouseOffSetWithMovedObjectPosition As Point
        Get
            Return _MouseOffSetWithMovedObjectPosition
        End Get
        Set(value As Point)
            _MouseOffSetWithMovedObjectPosition = value
        End Set
    End Property


    Private Property PasteOffSet As Point
        Get
            Return _PasteOffSet
        End Get
        Set(value As Point)
            _PasteOffSet = value
        End Set
    End Property
    Public Property PasteInitialised As Boolean
        Get
            Return _PasteInitialised
        End Get
        Set(value As Boolean)
            _PasteInitialised = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here, so the count can only change through its backing field.
    ''' </summary>
    Private ReadOnly Property RemainingExpectedUserClicks As Integer
        Get
            Return _RemainingExpectedUserClicks
        End Get
    End Property
    Private Property InitialExpectedUserClicks As Integer
        Get
            Return _InitialExpectedUserClicks
        End Get
        Set(value As Integer)
            _InitialExpectedUserClicks = value
        End Set
    End Property
    Private ReadOnly Property UserClicks As List(Of Point)
        Get
            Return _UserClicks
        End Get
    End Property


    ''' <summary>
    ''' Returns the ribbon's current idle function name. Returns an empty string when there is no
    ''' view or no editor form, so callers can treat "" as meaning no mode is active.
    ''' </summary>
    Public ReadOnly Property CurrentIdleFunction As String
        Get
            Dim empty As String = ""
            If Me.GetView Is Nothing Then Return empty
            If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Return empty
            With Me.GetView.ParentVeltaNoEditorForm
                Return .FormRibbon.GetCurrentIdleFunction()
            End With
        End Get
    End Property

    ''' <summary>
    ''' True only when the parent form is an editor with exactly one selected UI item and that item
    ''' is a thumbnail viewer item. Zero selected items, or two or more, give False.
    ''' </summary>
    Private ReadOnly Property ThumbnailInsertPending As Boolean
        Get
            Dim Editor As VeltaNoEditorForm = TryCast(Me.GetView.ParentVeltaNoForm, VeltaNoEditorForm)
            If Editor Is Nothing Then Return False
            If Editor.SelectedVeltaNoUIItems.Count = 0 Then Return False
            If Editor.SelectedVeltaNoUIItems.Count > 1 Then Return False
            Dim ThumbnailItem As VeltaNoThumbnailViewerItem = TryCast(Editor.SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)
            If ThumbnailItem Is Nothing Then Return False
            Return True
        End Get
    End Property
    Public Property InsertingThumbnail As Boolean
        Get
            Return _InsertingThumbnail
        End Get
        Set(value As Boolean)
            _InsertingThumbnail = value
        End Set
    End Property

    Private Property PanOccured As Boolean
        Get
            Return _PanOccured
        End Get
        Set(value As Boolean)
            _PanOccured = value
        End Set
    End Property

    Private Property MouseOverDisplay As Boolean
        Get
            Return _MouseOverDisplay
        End Get
        Set(value As Boolean)
            _MouseOverDisplay = value
        End Set
    End Property

    ''' <summary>
    ''' The stored flag can force the elastic line on. When the flag is off, some ribbon idle
    ''' functions still turn it on: LinkWith and FormatPainter always do, and LinkOPRs does only
    ''' once a source OPR has been chosen. Any other function falls back to the stored False.
    ''' </summary>
    Private Property DrawElastic As Boolean
        Get
            Dim DoElastic = _DrawElastic
            If DoElastic = False Then
                Dim CurrentFunction As String = ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.CurrentIdleFunction
                Select Case CurrentFunction
                    Case "LinkWith"
                        Return True
                    Case "LinkOPRs"
                        If Me.SourceOPRForInsertionProcess Is Nothing = False Then
                            Return True
                        End If
                    Case "FormatPainter"
                        Return True
                End Select
            End If
            Return DoElastic
        End Get
        Set(value As Boolean)
            _DrawElastic = value
        End Set
    End Property

    ''' <summary>
    ''' Both pens are built together on first use and then reused. ElasticPen recreates the pair if
    ''' either one is missing.
    ''' </summary>
    Private _StandardElasticPen As Pen
    Private _DarkModeElasticPen As Pen
    ''' <summary>
    ''' LastDarkMode is always True, so the Select picks the light-grey dash pen when the session is
    ''' in dark mode and the dark-grey pen otherwise.
    ''' </summary>
    Public ReadOnly Property ElasticPen As Pen
        Get
            Dim LastDarkMode As Boolean = True
            If _StandardElasticPen Is Nothing OrElse _DarkModeElasticPen Is Nothing Then
                _StandardElasticPen = New System.Drawing.Pen(Color.FromArgb(255, 78, 78, 78), 1)
                ' A two-pixel dash followed by a two-pixel gap, with rounded ends.
                _StandardElasticPen.DashPattern = {2, 2}
                _StandardElasticPen.DashCap = System.Drawing.Drawing2D.DashCap.Round

                _DarkModeElasticPen = New System.Drawing.Pen(Color.FromArgb(255, 230, 230, 230), 1)
                _DarkModeElasticPen.DashPattern = {2, 2}
                _DarkModeElasticPen.DashCap = System.Drawing.Drawing2D.DashCap.Round
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case LastDarkMode
                    Return _DarkModeElasticPen
            End Select
            Return _StandardElasticPen
        End Get
    End Property

    Public Property AddConnectionPointItem As ElviNo.VeltaNoRibbonItem
        Get
            Return _AddConnectionPointItem
        End Get
        Set(value As ElviNo.VeltaNoRibbonItem)
            _AddConnectionPointItem = value
        End Set
    End Property
    ''' <summary>
    ''' True only while the add-connection-point ribbon item is in the Clicked state. Returns False
    ''' when no such item has been set.
    ''' </summary>
    Public ReadOnly Property ConnectionPointInsertionPending As Boolean
        Get
            If Me.AddConnectionPointItem Is Nothing Then Return False
            Dim ReturnValue As Boolean = False
            If AddConnectionPointItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Clicked Then ReturnValue = True
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Looks only at the first selected UI item. It returns the connection behind that item when
    ''' the item is a thumbnail whose source object is a VeltaNoConnection. Any exception, such as a
    ''' missing view, is swallowed and gives Nothing.
    ''' </summary>
    Public ReadOnly Property SelectedConnectionThumbnail As ElviNo.VeltaNoConnection
        Get
            Try
                If Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 0 Then
                    Return Nothing
                End If
                Dim ThumbnailItem As VeltaNoThumbnailViewerItem = TryCast(Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Item(0), VeltaNoThumbnailViewerItem)
                If ThumbnailItem Is Nothing Then Return Nothing
                Return TryCast(ThumbnailItem.SourceVeltaNoObject, ElviNo.VeltaNoConnection)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property ConnectionInsertionPending As Boolean
        Get
            Try
                ' True when the first selected item is a thumbnail whose source object is a
                ' VeltaNoConnection.
                If Me.SelectedConnectionThumbnail Is Nothing = False Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Dim _BlockCreatingClass As ElviNo.VeltaNoClass
    Private Property BlockCreatingClass As ElviNo.VeltaNoClass
        Get
            Return Me._BlockCreatingClass
        End Get
        Set(value As ElviNo.VeltaNoClass)
            Me._BlockCreatingClass = value
        End Set
    End Property

    Public ReadOnly Property ConnectionInsertionPoints As List(Of Point)
        Get
            Return _ConnectionInsertionPoints
        End Get
    End Property
    ''' <summary>
    ''' Maps the library editor's multi-phase ribbon function to a conductor count: Two, Three and
    ''' Four phase give 2, 3 and 4. A missing item or any other function call gives 1.
    ''' </summary>
    Public ReadOnly Property ConnectionMultiPhaseNumber As Integer
        Get
            Dim MultiPhaseItem As ElviNo.VeltaNoRibbonItem = Me.GetView.ParentVeltaNoEditorForm.MainEditorContainer.LibraryEditor.MultiPhaseItem
            If MultiPhaseItem Is Nothing Then Return 1
            Dim ReturnValue As Integer
            Select Case MultiPhaseItem.FunctionCall
                Case "TwoPhaseConnection"
                    ReturnValue = 2
                Case "ThreePhaseConnection"
                    ReturnValue = 3
                Case "FourPhaseConnection"
                    ReturnValue = 4
                Case Else
                    ReturnValue = 1
            End Select
            Return ReturnValue
        End Get
    End Property

    Private ReadOnly Property ConnectionNumberOnAxisPoints As List(Of Point)
        Get
            Return _ConnectionNumberOnAxisPoints
        End Get
    End Property
    ''' <summary>
    ''' True only while the ribbon idle function is exactly "MoveConnectionTextOnAxis". A missing
    ''' view or editor gives False.
    ''' </summary>
    Private ReadOnly Property ConnectionNumbersOnAxisPending As Boolean
        Get
            If Me.GetView Is Nothing Then Return False
            If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Return False
            If Me.GetView.ParentVeltaNoEditorForm.FormRibbon.GetCurrentIdleFunction = "MoveConnectionTextOnAxis" Then Return True
            Return False
        End Get
    End Property

    Private ReadOnly Property AlignObjectsPending As Boolean
        Get
            If Me.GetView Is Nothing Then Return False
            With Me.GetView
                If .ParentVeltaNoEditorForm Is Nothing Then Return False
                If .ParentVeltaNoEditorForm.FormRibbon.GetCurrentIdleFunction = "AlignObjects" Then Return True
            End With
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The getter is True while the editor's symbols-on-axis ribbon item is Clicked. The setter
    ''' ignores the value it is given: any assignment, True or False, puts that ribbon item back to
    ''' Idle, and it does nothing when the view, editor or item is missing.
    ''' </summary>
    Private Property SymbolsOnAxisPending As Boolean
        Get
            If Me.GetView Is Nothing Then Return False
            With Me.GetView
                If .ParentVeltaNoEditorForm Is Nothing Then Return False
                If .ParentVeltaNoEditorForm.SymbolsOnAxisItem Is Nothing Then Return False
                If .ParentVeltaNoEditorForm.SymbolsOnAxisItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Clicked Then
                    Return True
                End If
            End With
            Return False
        End Get
        Set(value As Boolean)
            If Me.GetView Is Nothing Then Exit Property
            With Me.GetView
                If .ParentVeltaNoEditorForm Is Nothing Then Exit Property
                If .ParentVeltaNoEditorForm.SymbolsOnAxisItem Is Nothing Then Exit Property
                .ParentVeltaNoEditorForm.SymbolsOnAxisItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Idle
            End With
        End Set
    End Property


    ''' <summary>
    ''' Unlike InsertingCableIndicators, this checks only the first selected item, so it can be True
    ''' while several items are selected. It has no exception guard, unlike
    ''' AssociationBlockInsertionPending.
    ''' </summary>
    Public ReadOnly Property CableIndicatorInsertionPending As Boolean
        Get
            If Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 0 Then Return False
            Dim ThumbnailItem As VeltaNoThumbnailViewerItem = TryCast(Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Item(0), VeltaNoThumbnailViewerItem)
            If ThumbnailItem Is Nothing Then Return False
            Dim CableIndicator As ElviNo.VeltaNoCableIndicator = TryCast(ThumbnailItem.SourceVeltaNoObject, ElviNo.VeltaNoCableIndicator)
            If CableIndicator Is Nothing Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property AssociationBlockInsertionPending As Boolean
        Get
            Try
                If Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 0 Then Return False
                Dim ThumbnailItem As VeltaNoThumbnailViewerItem = TryCast(Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Item(0), VeltaNoThumbnailViewerItem)
                If ThumbnailItem Is Nothing Then Return False
                Dim AssociationBlock As ElviNo.VeltaNoAssociationBlock = TryCast(ThumbnailItem.SourceVeltaNoObject, ElviNo.VeltaNoAssociationBlock)
                If AssociationBlock Is Nothing Then Return False
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property AssociationBlockInsertionPoints As List(Of Point)
        Get
            Return _AssociationBlockInsertionPoints
        End Get
    End Property

    Private Property FirstZoomWindowPoint As Point
        Get
            Return _FirstZoomWindowPoint
        End Get
        Set(value As Point)
            _FirstZoomWindowPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Built once from the inverted BackColor at alpha 200 and then cached. Later changes to
    ''' BackColor do not alter this brush until the field is cleared.
    ''' </summary>
    Public ReadOnly Property GridBrush As SolidBrush
        Get
            If _GridBrush Is Nothing Then
                Dim GridColor As Color = ElviNo.VeltaNoGraphicalElement.GetInvertedColor(Me.BackColor)
                _GridBrush = New SolidBrush(Color.FromArgb(200, GridColor.R, GridColor.G, GridColor.B))
            End If
            Return _GridBrush
        End Get
    End Property
    ''' <summary>
    ''' Cached the same way as GridBrush. It keeps the BackColor that was in effect when it was
    ''' first read.
    ''' </summary>
    Public ReadOnly Property BackColorBrush As SolidBrush
        Get
            If _BackColorBrush Is Nothing Then
                _BackColorBrush = New SolidBrush(Me.BackColor)
            End If
            Return _BackColorBrush
        End Get
    End Property


    Public Property ChamferCornersItem As ElviNo.VeltaNoRibbonItem
        Get
            Return _ChamferCornersItem
        End Get
        Set(value As ElviNo.VeltaNoRibbonItem)
            _ChamferCornersItem = value
        End Set
    End Property
    ''' <summary>
    ''' True only when the chamfer ribbon item exists and is Clicked. SetTextMaxWidthEnabled and
    ''' ScalingEnabled below follow the same rule for their own items.
    ''' </summary>
    Public ReadOnly Property ChamferRectangleCornersEnabled As Boolean
        Get
            If Me.ChamferCornersItem Is Nothing Then Return False
            If Me.ChamferCornersItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Clicked Then Return True
            Return False
        End Get
    End Property

    Public Property ScalingItem As ElviNo.VeltaNoRibbonItem
        Get
            Return _ScalingItem
        End Get
        Set(value As ElviNo.VeltaNoRibbonItem)
            _ScalingItem = value
        End Set
    End Property
    Public Property SetTextMaxWidthItem As ElviNo.VeltaNoRibbonItem
        Get
            Return _SetTextMaxWidthItem
        End Get
        Set(value As ElviNo.VeltaNoRibbonItem)
            _SetTextMaxWidthItem = value
        End Set
    End Property
    Public Property ScalingFactorItem As ElviNo.VeltaNoRibbonItem
        Get
            Return _ScalingFactorItem
        End Get
        Set(value As ElviNo.VeltaNoRibbonItem)
            _ScalingFactorItem = value
        End Set
    End Property

    Public Property FormatPainterItem As ElviNo.VeltaNoRibbonItem
        Get
            Return _FormatPainterItem
        End Get
        Set(value As ElviNo.VeltaNoRibbonItem)
            _FormatPainterItem = value
        End Set
    End Property

    Public ReadOnly Property SetTextMaxWidthEnabled As Boolean
        Get
            If Me.SetTextMaxWidthItem Is Nothing Then Return False
            If Me.SetTextMaxWidthItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Clicked Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property ScalingEnabled As Boolean
        Get
            If Me.ScalingItem Is Nothing Then Return False
            If Me.ScalingItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Clicked Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Never active in the editor's main view. In any other view it is True whenever the OPR
    ''' insertion ribbon item exists and is in any state other than Idle, not only Clicked.
    ''' </summary>
    Private ReadOnly Property OPRInsertionProcessEnabled As Boolean
        Get
            Dim Editor As VeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            If Me.GetView Is Editor.MainView Then Return False
            If Editor.OPRInsertionProcessItem Is Nothing Then Return False
            If Editor.OPRInsertionProcessItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Idle Then Return False
            Return True
        End Get
    End Property
    Private Property OPRInsertionPointClosestToCursor As ElviNo.VeltaNoConnectionPoint
        Get
            Return Me._NextOPRInsertionPoint
        End Get
        Set(value As ElviNo.VeltaNoConnectionPoint)
            Me._NextOPRInsertionPoint = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the editor form's value rather than storing one here. It gives Nothing, or
    ''' ignores the assignment, when the view or editor is missing.
    ''' </summary>
    Private Property SourceOPRForInsertionProcess As ElviNo.VeltaNoOPR
        Get
            Dim View As VeltaNoView = Me.GetView
            If View Is Nothing Then Return Nothing
            Dim Editor As VeltaNoEditorForm = View.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return Nothing
            Return Editor.SourceOPRForInsertionProcess
        End Get
        Set(value As ElviNo.VeltaNoOPR)
            Dim View As VeltaNoView = Me.GetView
            If View Is Nothing Then Exit Property
            Dim Editor As VeltaNoEditorForm = View.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Exit Property
            Editor.SourceOPRForInsertionProcess = value
        End Set
    End Property

    Private Property OrientableConnectionPointClosestToCursor As ElviNo.VeltaNoConnectionPoint
        Get
            Return Me._NextOrientedConnectionsPosition
        End Get
        Set(value As ElviNo.VeltaNoConnectionPoint)
            Me._NextOrientedConnectionsPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first read with this display as its owner, then reused.
    ''' </summary>
    Public ReadOnly Property OffPageElasticText As VeltaNoOffPageElasticText
        Get
            If _OffPageElasticText Is Nothing Then
                _OffPageElasticText = New VeltaNoOffPageElasticText(Me)
            End If
            Return _OffPageElasticText
        End Get
    End Property

    Private Property ListBlockBeingInserted As ElviNo.VeltaNoListHeader
        Get
            Return _ListBlockBeingInserted
        End Get
        Set(value As ElviNo.VeltaNoListHeader)
            _ListBlockBeingInserted = value
        End Set
    End Property


    ''' <summary>
    ''' Negative values are clamped to zero. For example, assigning -5 stores 0, while 12 is stored
    ''' unchanged.
    ''' </summary>
    Public Property TempDeltaMultiPhaseSpacing As Integer
        Get
            Return _TempDeltaMultiPhaseSpacing
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            Me._TempDeltaMultiPhaseSpacing = value
        End Set
    End Property

    ''' <summary>
    ''' Multi-phase insertion needs both a selected connection thumbnail and a phase count above 1.
    ''' A single-phase connection, or any multi-phase item state without a connection thumbnail,
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property MultiPhaseConnectionInserting As Boolean
        Get
            If Me.ConnectionInsertionPending = True AndAlso Me.ConnectionMultiPhaseNumber > 1 Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' ThumbnailInsertPending guarantees exactly one selected thumbnail item, so reading InnerList
    ''' item 0 is within range. The result is True only when that item's source object is a cable
    ''' indicator.
    ''' </summary>
    Public ReadOnly Property InsertingCableIndicators As Boolean
        Get
            Dim View As VeltaNoView = Me.GetView
            If View Is Nothing Then Return False
            Dim Editor As VeltaNoEditorForm = View.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            If Me.ThumbnailInsertPending = True Then
                Dim CableIndicator = TryCast(Editor.SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, ElviNo.VeltaNoCableIndicator)
                If CableIndicator Is Nothing = False Then Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property OrientingConnections As Boolean
        Get
            Dim View As VeltaNoView = Me.GetView
            If View Is Nothing Then Return False
            Dim Editor As VeltaNoEditorForm = View.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            If Editor.OrientedConnectionsProcessItem Is Nothing Then Return False
            If Editor.OrientedConnectionsProcessItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Clicked Then
                Return True
            End If
            Return False
        End Get
    End Property

    Private Property OrientableConnectionPointsWindow As VeltaNoOrientedConnectionWindow
        Get
            Return _OrientableConnectionPointsWindow
        End Get
        Set(value As VeltaNoOrientedConnectionWindow)
            _OrientableConnectionPointsWindow = value
        End Set
    End Property
    ''' <summary>
    ''' True as soon as a window reference is held. It does not check whether the window is visible.
    ''' </summary>
    Public ReadOnly Property OrientableConnectionPointsWindowDisplayed As Boolean
        Get
            If Me.OrientableConnectionPointsWindow Is Nothing = False Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Depends on the editor's ActiveIdleFunction, not on the ribbon's idle function used by
    ''' CurrentIdleFunction.
    ''' </summary>
    Private ReadOnly Property ResetGraphicalBlockInsertionPointPending As Boolean
        Get
            Dim Editor As VeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            Select Case Editor.ActiveIdleFunction
                Case "SetLayoutInsertionPoint"
                    Return True
            End Select
            Return False
        End Get
    End Property
    Private Property DecreasePendingLayoutsOnMouseUp As Boolean
        Get
            Return _DecreasePendingLayoutsOnMouseUp
        End Get
        Set(value As Boolean)
            _DecreasePendingLayoutsOnMouseUp = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the editor's ElementsToLayout. When there is no editor, or an exception occurs while
    ''' reaching it, it returns a fresh empty dictionary. Anything added to that fresh dictionary is
    ''' not kept. The setter does nothing without an editor.
    ''' </summary>
    Private Property PendingLayouts As ElviNo.VeltaNoDictionary
        Get
            Try
                If Me.GetView.ParentVeltaNoEditorForm Is Nothing = False Then
                    Return Me.GetView.ParentVeltaNoEditorForm.ElementsToLayout
                End If
                Return New ElviNo.VeltaNoDictionary
            Catch ex As Exception
                Return New ElviNo.VeltaNoDictionary
            End Try
        End Get
        Set(value As ElviNo.VeltaNoDictionary)
            If Me.GetView.ParentVeltaNoEditorForm Is Nothing = False Then Me.GetView.ParentVeltaNoEditorForm.ElementsToLayout = value
        End Set
    End Property
    Private ReadOnly Property PendingLayout As ElviNo.VeltaNoLayoutBlock
        Get
            If Me.PendingLayouts Is Nothing = False AndAlso Me.PendingLayouts.Count > 0 Then
                ' Only the first entry counts as the pending layout. Every entry must be a
                ' VeltaNoLayoutBlock, otherwise CType throws InvalidCastException here.
                Return CType(PendingLayouts.List(0), ElviNo.VeltaNoLayoutBlock)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' True when PendingLayouts has at least one entry, because PendingLayout then returns the
    ''' first one.
    ''' </summary>
    Private ReadOnly Property LayoutPending As Boolean
        Get
            If Me.PendingLayout Is Nothing = False Then
                Return True
            End If
            Return False
        End Get
    End Property
    Private Property MoveCancelled As Boolean
        Get
            Return _MoveCancelled
        End Get
        Set(value As Boolean)
            _MoveCancelled = value
        End Set
    End Property

    Private ReadOnly Property InsertingRail As Boolean
        Get
            Dim Editor As VeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            Select Case Editor.ActiveIdleFunction
                Case "AddRail"
                    Return True
            End Select
            Return False
        End Get
    End Property
    Private ReadOnly Property InsertingWireDuct As Boolean
        Get
            Dim Editor As VeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            Select Case Editor.ActiveIdleFunction
                Case "AddWireDuct"
                    Return True
            End Select
            Return False
        End Get
    End Property
    Private Property StretchableLayoutItemBeingInserted As VeltaNoGraphicalEditorItem
        Get
            Return _StretchableLayoutItemBeingInserted
        End Get
        Set(value As VeltaNoGraphicalEditorItem)
            _StretchableLayoutItemBeingInserted = value
        End Set
    End Property
    Public ReadOnly Property MainLayoutBlock As ElviNo.VeltaNoLayoutBlock
        Get
            Return TryCast(MainVeltaNoGraphicalElement, ElviNo.VeltaNoLayoutBlock)
        End Get
    End Property
    ''' <summary>
    ''' The "SplitListBlock" case is empty, so only that function goes on to the check below. Every
    ''' other function returns False. The result is True only when the editor also holds a list
    ''' block to split.
    ''' </summary>
    Public ReadOnly Property ListBlockBeingSplit As Boolean
        Get
            Dim Editor As VeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            Select Case Editor.ActiveIdleFunction
                Case "SplitListBlock"
                Case Else
                    Return False
            End Select
            If Editor.ListBlockToSplit Is Nothing = False Then Return True
            Return False
        End Get
    End Property
    Private Property ThumbnailGotInserted As Boolean
        Get
            Return _ThumbnailGotInserted
        End Get
        Set(value As Boolean)
            _ThumbnailGotInserted = value
        End Set
    End Property

    Private Property SelectedLayoutInstanceAbsolutePosition As Point
        Get
            Return _SelectedLayoutInstanceAbsolutePosition
        End Get
        Set(value As Point)
            _SelectedLayoutInstanceAbsolutePosition = value
        End Set
    End Property

    Private Property SelectedTextFromMaxWidthCorner As VeltaNoGraphicalEditorItem
        Get
            Return _SelectedTextFromMaxWidthCorner
        End Get
        Set(value As VeltaNoGraphicalEditorItem)
            _SelectedTextFromMaxWidthCorner = value
        End Set
    End Property
    Private Property MousePositionOnSelectedTextFromMaxWidthCorner As Point
        Get
            Return _MousePositionOnSelectedTextFromMaxWidthCorner
        End Get
        Set(value As Point)
            _MousePositionOnSelectedTextFromMaxWidthCorner = value
        End Set
    End Property
    Private Property CurrentSelectedMaxWidth As Integer
        Get
            Return _CurrentSelectedMaxWidth
        End Get
        Set(value As Integer)
            _CurrentSelectedMaxWidth = value
        End Set
    End Property
    Public Property CurrentGdiGraphics3D As GDIGraphics3D
        Get
            Return _CurrentGdiGraphics3D
        End Get
        Set(value As GDIGraphics3D)
            _CurrentGdiGraphics3D = value
        End Set
    End Property
    Public Property ModelBounds As Bounds3D
        Get
            Return _ModelBounds
        End Get
        Set(value As Bounds3D)
            _ModelBounds = value
        End Set
    End Property
    Public ReadOnly Property ModelTransform As Matrix4D
        Get
            Return _ModelTransform
        End Get
    End Property
    ''' <summary>
    ''' Forwards the library editor's lock flag. It gives False when any link from view to library
    ''' editor is missing.
    ''' </summary>
    Private ReadOnly Property ThumbnailLocked As Boolean
        Get
            Dim View As VeltaNoView = Me.GetView
            If View Is Nothing Then Return False
            Dim Editor As VeltaNoEditorForm = View.ParentVeltaNoEditorForm
            If Editor Is Nothing Then Return False
            If Editor.MainEditorContainer Is Nothing Then Return False
            If Editor.MainEditorContainer.LibraryEditor Is Nothing Then Return False
            Return Editor.MainEditorContainer.LibraryEditor.ThumbnailLocked
        End Get
    End Property

    Private Property InitialCaptureMousePosition As Point
        Get
            Return _InitialCaptureMousePosition
        End Get
        Set(value As Point)
            _InitialCaptureMousePosition = value
        End Set
    End Property
    Private Property CurrentAbsoluteMousePosition As Point
        Get
            Return _CurrentAbsoluteMousePosition
        End Get
        Set(value As Point)
            _CurrentAbsoluteMousePosition = value
        End Set
    End Property
    Private Property AutoScrollDelta As Integer
        Get
            Return _AutoScrollDelta
        End Get
        Set(value As Integer)
            _AutoScrollDelta = value
        End Set
    End Property
    Private ReadOnly Property ScrollTimer As Timer
        Get
            Return _ScrollTimer
        End Get
    End Property

    Private Property DragOccuring As Boolean
        Get
            Return _DragOccuring
        End Get
        Set(value As Boolean)
            _DragOccuring = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same dark-mode selection as ElasticPen: the light pen in dark mode and the dark pen
    ''' otherwise. It is solid, with no dash pattern.
    ''' </summary>
    Private ReadOnly Property CursorCrossPen As Pen
        Get
            Dim LastDarkMode As Boolean = True
            If _StandardCursorCrossPen Is Nothing OrElse _DarkModeCursorCrossPen Is Nothing Then
                _StandardCursorCrossPen = New System.Drawing.Pen(Color.FromArgb(255, 78, 78, 78), 1)
                _DarkModeCursorCrossPen = New Pen(Color.FromArgb(255, 204, 204, 204), 1)
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case LastDarkMode
                    Return _DarkModeCursorCrossPen
            End Select
            Return _StandardCursorCrossPen
        End Get
    End Property


    ''' <summary>
    ''' Entering the Clicked state turns zoom-window mode on and clears the first selection corner,
    ''' so the next click starts a new window. Any other status turns the mode off.
    ''' </summary>
    Public Sub SetZoomWindow(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case ElviNo.VeltaNoRibbonItem.Statuses.Clicked
                Me.ZoomWindowEnabled = True
                Me.SelectionRectangleFirstCornerPosition = Nothing
            Case Else
                Me.ZoomWindowEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Does nothing while a threading process is running. Otherwise it replaces the source object
    ''' with whatever RefreshObject returns, rebuilds the drawables from the imported drawing's
    ''' model when a 3D graphics context exists, and repaints unless a thumbnail is being inserted.
    ''' </summary>
    Public Overrides Sub Refresh()
        If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess = True Then Exit Sub
        If Me.SourceVeltaNoObject Is Nothing = False Then
            Me.SourceVeltaNoObject = Me.SourceVeltaNoObject.RefreshObject()
        End If
        If Me.SourceVeltaNoDrawingImport Is Nothing = False Then
            If Me.CurrentGdiGraphics3D Is Nothing = False Then Me.CurrentGdiGraphics3D.CreateDrawables(Me.SourceVeltaNoDrawingImport.Model)
        End If
        If Me.InsertingThumbnail = False Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Right or middle button pans relative to the position before the move. Left button runs a
    ''' chain of early exits: text max-width resizing, pending thumbnail insert, object creation and
    ''' list-block column resizing. After those it goes on to auto-scroll, selection rectangle and
    ''' hover testing, then repaints.
    ''' </summary>
    Private Sub ProcessMouseMoveWithCapture(AdjustedMouseLocation As Point, CurrentUnadjustedMousePosition As Point, MouseButton As System.Windows.Forms.MouseButtons)
        Select Case True
            Case MouseButton = MouseButtons.Right, MouseButton = MouseButtons.Middle
                Pan(CurrentUnadjustedMousePosition, MousePositionBeforeMove)
                ' Records that a pan happened during this capture, for use outside this method.
                PanOccured = True
            Case MouseButton = MouseButtons.Left
                If Me.SelectedTextFromMaxWidthCorner Is Nothing = False Then
                    With SelectedTextFromMaxWidthCorner.SourceTextObject
                        ' Centred text grows on both sides, so the delta counts twice.
                        ' Left-aligned text grows to the right, and other alignments grow to the
                        ' left. For example, with CurrentSelectedMaxWidth 100 and a delta of 10,
                        ' the result is 120 for centred, 110 for left and 90 for other alignments.
                        Select Case .Alignment
                            Case ElviNo.VeltaNoTextObject.TextAlignments.Center
                                .MaxWidth = Me.CurrentSelectedMaxWidth + 2 * Me.GetTextMaxWidthDelta
                            Case ElviNo.VeltaNoTextObject.TextAlignments.Left
                                .MaxWidth = Me.CurrentSelectedMaxWidth + Me.GetTextMaxWidthDelta
                            Case Else
                                .MaxWidth = Me.CurrentSelectedMaxWidth - Me.GetTextMaxWidthDelta
                        End Select
                    End With
                    ' Clears the global mouse delta so that resizing the text width does not also
                    ' move the selection.
                    ElviNo.VeltaNoGlobalStuff.MouseDelta = New Point(0, 0)
                    Exit Sub
                End If
                If Me.ThumbnailInsertPending = True Then
                    Exit Sub
                End If
                ' Measured from the position before the click-and-drag, not the previous move. For
                ' example, a start of (100, 50) and a current position of (130, 40) give (30,
                ' -10).
                Me.UnscaledAndUnadjustedMouseDelta = New Point(CurrentUnadjustedMousePosition.X - MousePositionBeforeClickAndDrag.X, CurrentUnadjustedMousePosition.Y - MousePositionBeforeClickAndDrag.Y)
                ' The raw delta is recorded even while an object is being created, but nothing
                ' after this line runs in that case.
                If Me.ObjectInCreation Is Nothing = False Then Exit Sub
                If Me.ShouldMouseDeltaBeCalculated Then
                    ' The global mouse delta is updated only when no insertion or idle-function
                    ' mode blocks it (see ShouldMouseDeltaBeCalculated). The position is scaled by
                    ' the root editor item.
                    SetMouseDelta(Me.RootGraphicalEditorItem.GetScaledMousePosition(CurrentUnadjustedMousePosition, True))
                End If
                ' While a list-block column handle is selected, the drag goes to the column
                ' instead. The delta is handed to ListBlockColumnMouseDelta and the general delta
                ' is zeroed so that selected objects stay in place.
                If ElviNo.VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle Is Nothing = False Then
                    ElviNo.VeltaNoGlobalStuff.ListBlockColumnMouseDelta = ElviNo.VeltaNoGlobalStuff.MouseDelta
                    ElviNo.VeltaNoGlobalStuff.MouseDelta = New Point(0, 0)
                    Me.Invalidate()
                    Exit Sub
                End If
                ' Store the absolute position first, because InitialiseAutoScrollIfRequired may
                ' use it to decide whether to scroll.
                Me.CurrentAbsoluteMousePosition = CurrentUnadjustedMousePosition
                InitialiseAutoScrollIfRequired()
                If ShouldSelectionRectangleBeDrawn() Then
                    Me.SelectionRectangleSecondCornerPosition = New VeltaNoPoint(CurrentUnadjustedMousePosition)
                Else
                    Me.SelectionRectangleSecondCornerPosition = Nothing
                End If
                ' ShouldMouseOverItemBeEvaluated can set this flag through its argument. HitTest
                ' then uses it to decide whether to test the current item.
                Dim DontTestCurrentItem As Boolean = False
                If ShouldMouseOverItemBeEvaluated(DontTestCurrentItem) Then
                    Dim CurrentPosition As Point = GetOffSetPosition(CurrentUnadjustedMousePosition)
                    Dim MouseOverItem As VeltaNoGraphicalEditorItem = Me.HitTest(CurrentPosition, ElviNo.VeltaNoInterfaces.MouseActions.Move, DontTestCurrentItem)
                    SetMouseOverItem(MouseOverItem)
                End If
                Me.Invalidate()
        End Select
    End Sub

    ''' <summary>
    ''' Returns False when any insertion or placement mode is active: rail or wire duct, a
    ''' just-inserted thumbnail, connection points, OPR insertion, any ribbon idle function, a
    ''' pending layout, a list-block split, cable indicators or object alignment. Only when none of
    ''' these apply does it return True and let the drag move the selection. Every listed case
    ''' returns False, so their order only sets which properties are read before a match.
    ''' </summary>
    Private Function ShouldMouseDeltaBeCalculated() As Boolean
        Select Case True
            Case Me.InsertingRail = True, Me.InsertingWireDuct = True
                Return False
            Case Me.ThumbnailGotInserted
                Return False
            Case Me.ConnectionPointInsertionPending = True
                Return False
            Case Me.OPRInsertionProcessEnabled = True
                Return False
            Case Me.CurrentIdleFunction <> ""
                Return False
            Case Me.LayoutPending = True
                Return False
            Case Me.ListBlockBeingSplit = True
                Return False
            Case Me.InsertingCableIndicators = True
                Return False
            Case Me.AlignObjectsPending = True
                Return False
            Case Else
                Return True
        End Select
    End Function

End Class
