' A PictureBox-based display that shows one source object (a graphical element or a whole drawing
' import) and keeps the editing state around it: zoom and offset, mouse positions, selection
' rectangle, rotation, object creation and the insertion steps that come before it. Setting
' SourceVeltaNoObject is the entry point. It resolves the object to show, reads
' MainVeltaNoGraphicalElement to find the top-level element (which may enable the display and zoom
' to fit), builds a fresh root editor item from it, and then sets the shadowed Enabled flag.
' Several properties hold no state of their own and read the view, the parent form or the ribbon
' instead, looking them up anew on each access. Most of the rest are plain backing fields for
' mouse, creation and insertion tracking.
Imports WW.Cad.Model
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports WW.Math
Imports WW.Math.Extensions
Imports WW.Math.Interfaces
Imports WW.Cad.Drawing.GDI
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Drawing
Imports ElviNo.VeltaNoGlobalStuff
Imports InputDialogLibrary.InputDialog
Imports GalveLix.VeltaNoControlDisplayTools

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl
    Implements IVeltaNoGraphicalDisplay

#Region " Classes Declaration "
    ''' <summary>
    ''' Shared by every instance and left as Nothing here. Neither the constructor nor
    ''' InitialiseSelectionPen creates them.
    ''' </summary>
    Private Shared _StandardCursorCrossPen As Pen = Nothing
    Private Shared _DarkModeCursorCrossPen As Pen = Nothing
    ''' <summary>
    ''' Per-instance selection pens. They are created in InitialiseSelectionPen, and
    ''' SelectionRectanglePen picks one of them on each read.
    ''' </summary>
    Private _StandardSelectionRectanglePen As Pen
    Private _DarkModeSelectionRectanglePen As Pen

    Public Sub New()
        ' Enabled is the shadowed property, so this assignment already runs ShowDisabled, before
        ' the pens are created.
        Enabled = False
        InitialiseSelectionPen()
        AllowDrop = True
        ' The Interval is in milliseconds, so the scroll timer ticks about every 30 ms once
        ' started.
        ScrollTimer.Interval = 30
    End Sub

    Private Sub InitialiseSelectionPen()
        ' Alpha 128 makes the rectangle half transparent. The standard pen is dark grey, and the
        ' dark-mode pen below is light grey so it stands out on a dark background.
        _StandardSelectionRectanglePen = New Pen(Color.FromArgb(128, 78, 78, 78))
        _StandardSelectionRectanglePen.DashStyle = DashStyle.DashDot
        _DarkModeSelectionRectanglePen = New Pen(Color.FromArgb(128, 230, 230, 230))
        _DarkModeSelectionRectanglePen.DashStyle = DashStyle.DashDot
    End Sub

    'This is the object that the GraphicalDisplay is showing
    Private WithEvents _SourceVeltaNoObject As VeltaNoObject
    Public Property SourceVeltaNoObject() As VeltaNoObject Implements IVeltaNoGraphicalDisplay.SourceVeltaNoObject
        Get
            Return _SourceVeltaNoObject
        End Get
        Set(ByVal SourceObjectValue As VeltaNoObject)
            ' Reassigning the same reference returns at once: no rebuild, no Enabled change and no
            ' repaint.
            If SourceObjectValue Is _SourceVeltaNoObject Then
                Exit Property
            End If
            'if we have a drawing, the image source is the drawing itself, not a particular item in the drawing
            If SourceObjectValue IsNot Nothing AndAlso TypeOf SourceObjectValue.RootObject Is VeltaNoDrawingImport Then
                ' For example, picking a second item from a drawing import that is already shown
                ' resolves to the same import and exits here.
                If SourceObjectValue.RootObject Is _SourceVeltaNoObject Then
                    Exit Property
                Else
                    _SourceVeltaNoObject = SourceObjectValue.RootObject
                End If
            Else
                _SourceVeltaNoObject = SourceObjectValue
            End If
            'the root editor item is created when the source veltaNoObject is set => if printing, this is not done
            'so dont do this if printing
            If MainVeltaNoGraphicalElement IsNot Nothing Then
                ' Every accepted change builds a new root editor item around the top-level
                ' element, passing Nothing as the third argument.
                _RootGraphicalEditorItem = New VeltaNoGraphicalEditorItem(MainVeltaNoGraphicalElement, Me, Nothing)
            Else
                'setting the sourceVeltaNoObject to nothing wont set enabled to false => do it here 
                SetPreview()
            End If
            'if we cant find a RootGraphicalEditorItem we are in an unhealthy situation
            If Me.RootGraphicalEditorItem Is Nothing Then
                Me.Enabled = False
            Else
                ' The source is overwritten with the element the root editor item wraps, so after
                ' this set SourceVeltaNoObject may differ from the value passed in. The field is
                ' assigned directly, so the setter is not re-entered.
                _SourceVeltaNoObject = RootGraphicalEditorItem.SourceVeltaNoGraphicalElement
                Me.Enabled = True
            End If
            ' A drawing import is not a graphical element, so MainVeltaNoGraphicalElement is
            ' Nothing for it. This re-enables the display for an import even though the step above
            ' disabled it.
            If Not SourceVeltaNoDrawingImport Is Nothing Then
                Me.Enabled = True
            End If
            ' No repaint is requested while the session's SuspendRefresh is set or when the
            ' display has no container.
            If Not VeltaNoGlobalStuff.Session.SuspendRefresh AndAlso Me.ParentVeltaNoContainer IsNot Nothing Then
                Me.ParentVeltaNoContainer.Invalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' TryCast gives Nothing when the source is a drawing import or any non-graphical object, and
    ''' MainVeltaNoGraphicalElement treats that as "nothing to show".
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoGraphicalElement() As VeltaNoGraphicalElement Implements IVeltaNoGraphicalDisplay.SourceVeltaNoGraphicalElement
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoGraphicalElement)
        End Get
    End Property
    ''' <summary>
    ''' Non-Nothing only when the setter kept a drawing import as the source. The setter uses this
    ''' to re-enable the display.
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoDrawingImport() As VeltaNoDrawingImport Implements IVeltaNoGraphicalDisplay.SourceVeltaNoDrawingImport
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoDrawingImport)
        End Get
    End Property
    'This is what the PictureBox is actually showing.
    ''' <summary>
    ''' handles the creation of the upper level _rootGraphicalEditorItem when a sourceVeltaNoObject is put in
    ''' </summary>
    ''' <remarks></remarks>
    Private _RootGraphicalEditorItem As VeltaNoGraphicalEditorItem
    ''' <summary>
    ''' Replaced only by the SourceVeltaNoObject setter, and only when a main element exists.
    ''' </summary>
    Public ReadOnly Property RootGraphicalEditorItem As VeltaNoGraphicalEditorItem
        Get
            Return _RootGraphicalEditorItem
        End Get
    End Property
    Public ReadOnly Property SourceVeltaNoWorkObject As VeltaNoWorkObject
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        End Get
    End Property
    ''' <summary>
    ''' Remembers the top-level element for which ZoomAll last ran, so switching between items under
    ''' the same top-level element does not rezoom.
    ''' </summary>
    Private _PreviousMainGraphicalElement As VeltaNoGraphicalElement
    ''' <summary>
    ''' handles the creation of the top level element
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _MainVeltaNoGraphicalElement As VeltaNoGraphicalElement
    ''' <summary>
    ''' A getter with side effects. It caches the top-level parent of the source in
    ''' _MainVeltaNoGraphicalElement, and when that changes it enables the display and zooms to fit.
    ''' Any exception while evaluating it is caught below and makes the getter return Nothing.
    ''' </summary>
    Public ReadOnly Property MainVeltaNoGraphicalElement As VeltaNoGraphicalElement
        Get
            Try
                ' Exit Property returns the getter's implicit result, which is Nothing here, after
                ' the cache has been cleared.
                If SourceVeltaNoGraphicalElement Is Nothing Then
                    _MainVeltaNoGraphicalElement = Nothing
                    Exit Property
                End If
                ' Select Case True runs the first case that evaluates to True. The first two cases
                ' have empty bodies, so they keep the cached element unchanged.
                Select Case True
                    Case _MainVeltaNoGraphicalElement Is SourceVeltaNoGraphicalElement.TopLevelParentGraphicalElement
                    ' The cached element is also kept while the root editor item's
                    ' GraphicalContext contains the source's ID, even when the cache is not the
                    ' source's top-level parent.
                    Case _MainVeltaNoGraphicalElement IsNot Nothing AndAlso RootGraphicalEditorItem.GraphicalContext.ContainsKey(_SourceVeltaNoObject.ID)
                    Case _MainVeltaNoGraphicalElement Is SourceVeltaNoGraphicalElement.TopLevelParentGraphicalElement
                        'Do Nothing
                    Case Else
                        ' Only this branch changes the cached element, setting it to the source's
                        ' current top-level parent.
                        _MainVeltaNoGraphicalElement = SourceVeltaNoGraphicalElement.TopLevelParentGraphicalElement
                        If ParentVeltaNoContainer IsNot Nothing Then
                            Try
                                ' ShowEnabled is called directly, so the display looks enabled
                                ' while the _Enabled flag keeps its value.
                                If Enabled = False Then ShowEnabled()
                                If GetView IsNot Nothing AndAlso GetView.ParentVeltaNoForm IsNot Nothing Then
                                    If _PreviousMainGraphicalElement IsNot _MainVeltaNoGraphicalElement Then
                                        _PreviousMainGraphicalElement = _MainVeltaNoGraphicalElement
                                        ' For example, moving from an item under top-level X to
                                        ' one under top-level Y makes Y differ from the remembered
                                        ' X, so ZoomAll(False) runs once and Y is remembered.
                                        ParentVeltaNoContainer.ZoomAll(False)
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure while enabling or zooming leaves the new main element
                                ' cached but shows the display disabled.
                                ShowDisabled()
                            End Try
                        End If
                End Select
            Catch ex As Exception
                ' Any failure in the lookup clears the cache, so the getter returns Nothing.
                _MainVeltaNoGraphicalElement = Nothing
            End Try
            Return _MainVeltaNoGraphicalElement
        End Get
    End Property
    Public ReadOnly Property MainVeltaNoGraphicalObject As VeltaNoGraphicalObject
        Get
            Return TryCast(MainVeltaNoGraphicalElement, VeltaNoGraphicalObject)
        End Get
    End Property
#End Region

#Region " Properties Declarations "

#Region "Mouse and cursor tracking variables (actually process depedent between far, near or present"
    Private _PreviousMousePosition, _UnadjustedPreviousMouseLocation As Point
    Private _LastScaledMousePosition, _LastUsnappedScaledMousePosition As Point
    Public ReadOnly Property MouseDelta As Point
        Get
            ' Reads the session-wide value, not anything tracked per display.
            Return VeltaNoGlobalStuff.MouseDelta
        End Get
    End Property

    Private Property PreviousMousePosition As Point
        Get
            Return _PreviousMousePosition
        End Get
        Set(ByVal value As Point)
            _PreviousMousePosition = value
        End Set
    End Property
    Private Property UnadjustedPreviousMouseLocation As Point
        Get
            Return _UnadjustedPreviousMouseLocation
        End Get
        Set(ByVal value As Point)
            _UnadjustedPreviousMouseLocation = value
        End Set
    End Property

    Private Property LastScaledMousePosition As Point
        Get
            Return _LastScaledMousePosition
        End Get
        Set(ByVal value As Point)
            _LastScaledMousePosition = value
        End Set
    End Property
    Private Property LastUsnappedScaledMousePosition As Point
        Get
            Return _LastUsnappedScaledMousePosition
        End Get
        Set(ByVal value As Point)
            _LastUsnappedScaledMousePosition = value
        End Set
    End Property

    Private _CurrentMousePosition As Point

    Private Property CurrentMousePosition() As Point
        Get
            Return _CurrentMousePosition
        End Get
        Set(ByVal value As Point)
            _CurrentMousePosition = value
        End Set
    End Property

    ''' <summary>
    ''' Held as VeltaNoPoint, not Point. ZoomWindowEnabled sets it to Nothing when a zoom window
    ''' starts.
    ''' </summary>
    Private _SelectionRectangleFirstCornerPosition As VeltaNoPoint
    Private Property SelectionRectangleFirstCornerPosition() As VeltaNoPoint
        Get
            Return _SelectionRectangleFirstCornerPosition
        End Get
        Set(ByVal value As VeltaNoPoint)
            _SelectionRectangleFirstCornerPosition = value
        End Set
    End Property
    Private _SelectionRectangleSecondCornerPosition As VeltaNoPoint
    Private Property SelectionRectangleSecondCornerPosition() As VeltaNoPoint
        Get
            Return _SelectionRectangleSecondCornerPosition
        End Get
        Set(ByVal value As VeltaNoPoint)
            _SelectionRectangleSecondCornerPosition = value
        End Set
    End Property
#End Region

#Region "Enable"
    ''' <summary>
    ''' Backs a Shadows property. Code that holds this object as a Control or PictureBox reads and
    ''' writes the base Enabled instead, which the code here never changes.
    ''' </summary>
    Private _Enabled As Boolean = False

    Public Shadows Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            If Not _Enabled = value Then _Enabled = value
            ' ShowDisabled or ShowEnabled runs on every assignment, even when the value is
            ' unchanged, so assigning the same value re-applies the look.
            If Enabled = False Then
                ShowDisabled()
            Else
                ShowEnabled()
            End If
        End Set
    End Property
#End Region

#Region "Parent"
    Public ReadOnly Property ParentVeltaNoContainer() As VeltaNoContainer
        Get
            ' Looked up through GetVeltaNoContainer on each access; nothing is cached.
            Return GetVeltaNoContainer(Me)
        End Get
    End Property
#End Region

#Region "Zoom & Scrolling"
    Private _ZoomRatio As Single = 1.0
    Public Property ZoomRatio As Single
        Get
            Return _ZoomRatio
        End Get
        Set(ByVal ZRValue As Single)
            ' An equal value returns early, so the parent form is only told about real changes.
            If ZRValue = _ZoomRatio Then Exit Property
            _ZoomRatio = ZRValue
            If GetView IsNot Nothing AndAlso GetView.ParentVeltaNoForm IsNot Nothing Then
                ' With no view or parent form, the ratio changes locally and is not recorded on
                ' the form.
                GetView.ParentVeltaNoForm.SetLastZoomRatio(_ZoomRatio)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored unscaled. ScaledOffSet multiplies it by ZoomRatio on each read.
    ''' </summary>
    Private _OffSet As New Point
    Public Property OffSet As Point
        Get
            Return _OffSet
        End Get
        Set(ByVal OSValue As Point)
            _OffSet = OSValue
        End Set
    End Property

    ''' <summary>
    ''' Returns The offset scaled by the current zoom (each place on the screen in the Image coordinates system)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ScaledOffSet As Point
        Get
            ' Example: OffSet (100, -50) at ZoomRatio 1.5 gives (150, -75). CInt rounds halves to
            ' even, so X = 5 at ratio 0.5 gives 2.5, which becomes 2.
            Dim NewPoint As New Point(CInt(OffSet.X * ZoomRatio), CInt(OffSet.Y * ZoomRatio))
            Return NewPoint
        End Get
    End Property

    Public ReadOnly Property GetView As VeltaNoView
        Get
            ' Resolved anew on each access, so properties that call GetView several times repeat
            ' the lookup.
            Return GetViewForVeltaNoControl(Me)
        End Get
    End Property
#End Region

    Private _SelectionBrush As SolidBrush
    Public ReadOnly Property SelectionBrush() As SolidBrush
        Get
            Return _SelectionBrush
        End Get
    End Property

#Region "Coordinates"
    Private _CoordinatesInverted As Boolean = False
    Private Property CoordinatesInverted() As Boolean
        Get
            Return _CoordinatesInverted
        End Get
        Set(ByVal value As Boolean)
            _CoordinatesInverted = value
        End Set
    End Property

    Private _MouseOverItem As IVeltaNoUIItem
    ''' <summary>
    ''' Requests a repaint when the hover item is cleared, when it moves to an item with a different
    ''' source object, and whenever a non-Nothing item is set, even the same one. Invalidate only
    ''' marks the control for repainting, so several calls before the next paint produce one paint.
    ''' </summary>
    Private Property MouseOverItem() As IVeltaNoUIItem
        Get
            Return _MouseOverItem
        End Get
        Set(ByVal value As IVeltaNoUIItem)
            If value Is Nothing And Not _MouseOverItem Is Nothing Then
                Invalidate()
            End If
            If Not _MouseOverItem Is Nothing Then
                If Not value Is Nothing Then
                    If Not value.SourceVeltaNoObject Is _MouseOverItem.SourceVeltaNoObject Then
                        Dim TempItem As IVeltaNoUIItem = _MouseOverItem
                        _MouseOverItem = Nothing
                        Invalidate()
                    End If
                End If
            End If

            _MouseOverItem = value
            If Not _MouseOverItem Is Nothing Then
                Invalidate()
            End If
        End Set
    End Property

    Private _AdjustedlMouseClickPositionBeforeMove As Point = New Point
    ''' <summary>
    ''' when clicking in drawing editor mode
    ''' </summary>
    Public Property AdjustedlMouseClickPositionBeforeMove As Point
        Get
            Return _AdjustedlMouseClickPositionBeforeMove
        End Get
        Set(ByVal value As Point)
            _AdjustedlMouseClickPositionBeforeMove = value
        End Set
    End Property
    ''' <summary>
    ''' A read-only view of the same field as AdjustedlMouseClickPositionBeforeMove, not a separate
    ''' value.
    ''' </summary>
    Public ReadOnly Property MousePositionBeforeDisplayChange As Point
        Get
            Return _AdjustedlMouseClickPositionBeforeMove
        End Get
    End Property

    Private _DrawCross As Boolean = False
    ''' <summary>
    ''' The getter works out the cross from the current mode. With no view or editor form it returns
    ''' False. The editor form's large-cursor preference forces True. After that, the idle function
    ''' and the pending insertion states decide.
    ''' </summary>
    Public Property DrawCross As Boolean
        Get
            If GetView Is Nothing Then
                Return False
            End If
            If GetView.ParentVeltaNoEditorForm Is Nothing Then
                Return False
            End If
            If GetView.ParentVeltaNoEditorForm.DisplayLargeCursorCross Then
                Return True
            End If
            Select Case True
                ' While an idle function is active: LinkOPRs never shows the cross, an object
                ' already being created hides it, and a pending drawing-object creation shows it.
                Case CurrentIdleFunction.Trim <> ""
                    Select Case True
                        Case CurrentIdleFunction = "LinkOPRs"
                            Return False
                        Case Not ObjectInCreation Is Nothing
                            Return False
                        Case Not GetView.ParentVeltaNoEditorForm.DrawingObjectCreationPending Is Nothing
                            Return True
                        ' This compares clicks expected at the start with clicks still expected.
                        ' For example, 2 and 2 give 0, meaning no click has been made yet, so the
                        ' cross shows. After one click it is 2 − 1 = 1, and the next cases are
                        ' tried.
                        Case InitialExpectedUserClicks - RemainingExpectedUserClicks = 0
                            Return True
                        Case ConnectionPointInsertionPending
                            Return True
                        ' AddRail and AddWireDuct show the cross only until a stretchable layout
                        ' item is being inserted.
                        Case (CurrentIdleFunction = "AddRail" Or CurrentIdleFunction = "AddWireDuct") And StretchableLayoutItemBeingInserted Is Nothing
                            Return True
                        Case Else
                            Return False
                    End Select
                ' VB's And does not short-circuit, so the point list's Count is read even when no
                ' association block is pending, and that list must exist.
                Case AssociationBlockInsertionPending And AssociationBlockInsertionPoints.Count = 0
                    Return True
                Case CableIndicatorInsertionPending And UserClicks.Count = 0
                    Return True
                Case ConnectionPointInsertionPending
                    Return True
                ' With no idle function, the cross shows for a pending drawing-object creation
                ' that has not started an object, and for a connection insertion before its first
                ' point.
                Case GetView.ParentVeltaNoEditorForm IsNot Nothing
                    Select Case True
                        Case Not GetView.ParentVeltaNoEditorForm.DrawingObjectCreationPending Is Nothing And ObjectInCreation Is Nothing
                            Return True
                        Case ConnectionInsertionPending And ConnectionInsertionPoints.Count = 0
                            Return True
                        Case ThumbnailInsertPending And GetView.ParentVeltaNoEditorForm.DisplayLargeCursorCross
                            Return True
                    End Select
                    ' Any other state with an editor form hides the cross.
                    Return False
                Case Else
                    Return _DrawCross
            End Select
        End Get
        Set(ByVal value As Boolean)
            _DrawCross = value
        End Set
    End Property

    Private _ZoomWindowEnabled As Boolean = False
    Public Property ZoomWindowEnabled() As Boolean
        Get
            ' The zoom-window state lives on the parent form, not in the local field, and without a
            ' view or form the getter returns False.
            If GetView Is Nothing OrElse GetView.ParentVeltaNoForm Is Nothing Then
                Return False
            End If
            Return GetView.ParentVeltaNoForm.ZoomWindowEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes through the container's form, while the getter reads the view's
            ' form. Without a container or its form the assignment is ignored.
            If ParentVeltaNoContainer Is Nothing Then
                Exit Property
            End If
            If ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
                Exit Property
            End If

            ParentVeltaNoContainer.ParentVeltaNoForm.ZoomWindowEnabled = value
            If value Then
                ' Starting a zoom window discards any first corner left from an earlier selection
                ' rectangle.
                Me.SelectionRectangleFirstCornerPosition = Nothing
                If GetView.ParentVeltaNoForm IsNot Nothing Then
                    ' The ribbon's zoom-window button is kept Pressed or Normal to match the state
                    ' just written.
                    GetView.ParentVeltaNoForm.GraphicalDisplayZoomWindowRibbonItem.Status = VeltaNoRibbonItem.Statuses.Pressed
                End If
            Else
                If GetView.ParentVeltaNoForm IsNot Nothing Then
                    GetView.ParentVeltaNoForm.GraphicalDisplayZoomWindowRibbonItem.Status = VeltaNoRibbonItem.Statuses.Normal
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Chosen on every read, so a change to the session's DarkMode takes effect at the next paint
    ''' without rebuilding the pens.
    ''' </summary>
    Private ReadOnly Property SelectionRectanglePen As Pen
        Get
            Select Case True
                Case VeltaNoGlobalStuff.Session.DarkMode
                    Return _DarkModeSelectionRectanglePen
                Case Else
                    Return _StandardSelectionRectanglePen
            End Select
        End Get
    End Property

    Private _MouseOverGraphicDisplay As Boolean = False
    ''' <summary>
    ''' used to determine if we should put the NotDrawingContinuousLightGray shape inside of the screen if necessary
    ''' </summary>
    Private Property MouseOverGraphicDisplay As Boolean
        Get
            Return _MouseOverGraphicDisplay
        End Get
        Set(ByVal value As Boolean)
            ' Only leaving the display, that is setting False, requests a repaint. Setting True
            ' does not.
            _MouseOverGraphicDisplay = value
            If Not MouseOverGraphicDisplay Then
                Invalidate()
            End If
        End Set
    End Property
    Private ReadOnly Property RotateInActionIcon As Image
        Get
            ' Fetched from the session icon dictionary by key on each read.
            Return VeltaNoGlobalStuff.Session.SystemIcons("RotateInAction")
        End Get
    End Property
    ''' <summary>
    ''' Derived from the editor ribbon's current idle function. When that is not RotateObject, the
    ''' getter falls through and returns the default False.
    ''' </summary>
    Public Property RotateEnabled As Boolean
        Get
            If GetView Is Nothing Then
                Return False
            End If
            If GetView.ParentVeltaNoEditorForm Is Nothing Then
                Return False
            End If
            If Me.GetView.ParentVeltaNoEditorForm.FormRibbon.CurrentIdleFunction = "RotateObject" Then Return True
        End Get
        Set(ByVal value As Boolean)
            If GetView Is Nothing Then
                Exit Property
            End If
            If GetView.ParentVeltaNoEditorForm Is Nothing Then
                Exit Property
            End If
            Dim ActionRibbonItem As VeltaNoRibbonItem = GetView.ParentVeltaNoEditorForm.FormRibbon.GetIdleItemByFunctionCall("RotateObject")
            If ActionRibbonItem Is Nothing Then
                Exit Property
            End If
            ' The same IconOrMenuClicked call serves both directions. The status checks stop it
            ' from firing when the ribbon item already matches the requested state, for example
            ' when True is requested and the item is already Pressed.
            Select Case value
                Case True 'start rotating
                    If ActionRibbonItem.Status = VeltaNoRibbonItem.Statuses.Pressed Then Exit Property
                    ActionRibbonItem.IconOrMenuClicked()
                Case Else 'End Rotating
                    If ActionRibbonItem.Status = VeltaNoRibbonItem.Statuses.Normal Then Exit Property
                    ActionRibbonItem.IconOrMenuClicked()
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Rotation tracking: the centre, the starting angle and its change, the first clicked point
    ''' and the current mouse position, all plain backing stores.
    ''' </summary>
    Private _CenterOfRotation As Point
    Private Property CenterOfRotation As Point
        Get
            Return _CenterOfRotation
        End Get
        Set(ByVal value As Point)
            _CenterOfRotation = value
        End Set
    End Property
    Private Property InitialAngleValue As Integer
        Get
            Return _InitialAngleValue
        End Get
        Set(ByVal value As Integer)
            _InitialAngleValue = value
        End Set
    End Property
    Private Property AngleDeltaValue As Integer
        Get
            Return _AngleDeltaValue
        End Get
        Set(ByVal value As Integer)
            _AngleDeltaValue = value
        End Set
    End Property
    Private _InitialAngleValue As Integer
    Private _AngleDeltaValue As Integer
    Private Property RotateFirstClickedPoint As Point
        Get
            Return _RotateFirstClickedPoint
        End Get
        Set(ByVal value As Point)
            _RotateFirstClickedPoint = value
        End Set
    End Property
    Private _RotateFirstClickedPoint As Point = New Point
    Private Property RotateCurrentMousePosition As Point
        Get
            Return _RotateCurrentMousePosition
        End Get
        Set(ByVal value As Point)
            _RotateCurrentMousePosition = value
        End Set
    End Property
    Private _RotateCurrentMousePosition As Point = New Point
    Private _ObjectInCreation As VeltaNoGraphicalObject
    Public Property ObjectInCreation As VeltaNoGraphicalObject
        Get
            Return _ObjectInCreation
        End Get
        Set(ByVal value As VeltaNoGraphicalObject)
            ' Setting or clearing the object in creation stores the matching DrawCross flag in
            ' _DrawCross.
            _ObjectInCreation = value
            If Not _ObjectInCreation Is Nothing Then
                DrawCross = True
            Else
                DrawCross = False
            End If
        End Set
    End Property
    Private _NumberOfConstructionPointForCreation As Integer = 0
    Public Property NumberOfConstructionPointForCreation As Integer
        Get
            Return _NumberOfConstructionPointForCreation
        End Get
        Set(ByVal Value As Integer)
            _NumberOfConstructionPointForCreation = Value
            ' Setting the count to zero resets the object in creation using the form's active
            ' drawing ribbon item. This needs GetView and its ParentVeltaNoForm at that moment.
            If NumberOfConstructionPointForCreation = 0 Then
                ResetObjectInCreation(GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem)
            End If
        End Set
    End Property

    Private _InitialObjectInCreationConstructionPointsCreated As Boolean = False
    Public Property InitialObjectInCreationConstructionPointsCreated As Boolean
        Get
            Return _InitialObjectInCreationConstructionPointsCreated
        End Get
        Set(ByVal Value As Boolean)
            _InitialObjectInCreationConstructionPointsCreated = Value
        End Set
    End Property

    Public ReadOnly Property LocationFlagIcon As Image
        Get
            ' The two flag icons come from different stores: the session's system icons and the
            ' form's UI icons.
            Return VeltaNoGlobalStuff.Session.SystemIcons("LocationFlag4")
        End Get
    End Property
    Public ReadOnly Property LocationFlagMouseOverIcon As Image
        Get
            Return VeltaNoForm.UIIcons("LocationFlagMouseOver")
        End Get
    End Property
    Private _MouseOverLocationFlag As VeltaNoIndirectlySelectedGraphicalEditorItem
    Public Property MouseOverLocationFlag As VeltaNoIndirectlySelectedGraphicalEditorItem
        Get
            Return Nothing
        End Get
        Set(ByVal Value As VeltaNoIndirectlySelectedGraphicalEditorItem)
            ' The setter repaints only when a flag appears, when it disappears, or when it moves
            ' to a flag of a different graphical element. Setting a flag of the same element again
            ' does nothing. Cases are tested in order, so the fourth is reached only when both
            ' values are non-Nothing.
            Select Case True
                Case Value Is Nothing And _MouseOverLocationFlag Is Nothing
                    'do nothing
                Case Value Is Nothing And Not _MouseOverLocationFlag Is Nothing
                    _MouseOverLocationFlag = Nothing
                    Invalidate()
                Case Not Value Is Nothing And _MouseOverLocationFlag Is Nothing
                    Me._MouseOverLocationFlag = Value
                    Invalidate()
                Case Not _MouseOverLocationFlag.SourceVeltaNoGraphicalElement Is Value.SourceVeltaNoGraphicalElement
                    Me._MouseOverLocationFlag = Value
                    Invalidate()
            End Select

        End Set
    End Property

    Private _ClickedLocationFlag As VeltaNoIndirectlySelectedGraphicalEditorItem
    Public Property ClickedLocationFlag As VeltaNoIndirectlySelectedGraphicalEditorItem
        Get
            Return _ClickedLocationFlag
        End Get
        Set(ByVal value As VeltaNoIndirectlySelectedGraphicalEditorItem)
            _ClickedLocationFlag = value
        End Set
    End Property

    Private _SelectionRectangleInProcess As Boolean
    Private Property SelectionRectangleInProcess As Boolean
        Get
            Return _SelectionRectangleInProcess
        End Get
        Set(ByVal value As Boolean)
            _SelectionRectangleInProcess = value
        End Set
    End Property

    Private _PreviousUnadjustedMousePosition As Point
    Private _PreviousAdjustedMousePosition As Point
    Private _MousePositionBeforeMove As Point
    Private _MousePositionBeforeClickAndDrag As Point
    Private _UnscaledAndUnadjustedMouseDelta As Point
    Private Property PreviousUnadjustedMousePosition As Point
        Get
            Return _PreviousUnadjustedMousePosition
        End Get
        Set(ByVal value As Point)
            _PreviousUnadjustedMousePosition = value
        End Set
    End Property

    Private Property PreviousAdjustedMousePosition As Point
        Get
            Return _PreviousAdjustedMousePosition
        End Get
        Set(ByVal value As Point)
            _PreviousAdjustedMousePosition = value
        End Set
    End Property
    ''' <summary>
    ''' This is the mouse position to display at the start of a move operation
    ''' </summary>
    Private Property MousePositionBeforeMove As Point
        Get
            Return _MousePositionBeforeMove
        End Get
        Set(ByVal value As Point)
            _MousePositionBeforeMove = value
        End Set
    End Property
    'set when clicking in with any idle function other than layout functions
    'used by currently only to compute best mousePosition for paste in 
    Public Property MousePositionBeforeClickAndDrag As Point
        Get
            Return _MousePositionBeforeClickAndDrag
        End Get
        Set(ByVal Value As Point)
            _MousePositionBeforeClickAndDrag = Value
        End Set
    End Property
    Private _MouseOffSetWithMovedObjectPosition As Point

    Private _PasteOffSet As Point
    Private _PasteInitialised As Boolean
    ''' <summary>
    ''' The counters are compared in DrawCross. Their difference is the number of clicks already
    ''' made in the current action.
    ''' </summary>
    Private _RemainingExpectedUserClicks As Integer = 0
    Private _InitialExpectedUserClicks As Integer = 0
    ''' <summary>
    ''' Clicks collected for the current action. DrawCross shows the cross for a cable indicator
    ''' while this list is empty.
    ''' </summary>
    Private _UserClicks As New List(Of Point)
    Private _InsertingThumbnail As Boolean = False
    Private _PanOccured As Boolean = False

    Private _MouseOverDisplay As Boolean

    Private _DrawElastic As Boolean = False


    Private _AddConnectionPointItem As VeltaNoRibbonItem


#Region "Connection Insertion"
    Private _ConnectionInsertionPoints As New List(Of Point) 'contains index depending on _ConnectionInsertionPointIndex
    ''' <summary>
    ''' A separate list from the insertion points above, held next to them for connection insertion.
    ''' </summary>
    Private _ConnectionNumberOnAxisPoints As New List(Of Point)
#End Region

    ''' <summary>
    ''' Filled during association block insertion. DrawCross reads its Count to tell whether the
    ''' first point has been placed.
    ''' </summary>
    Private _AssociationBlockInsertionPoints As New List(Of Point)

#End Region
#End Region

#Region "Properties (normal location or handled by subs)"
    Private _FirstZoomWindowPoint As Point

#Region "Grid"

    ''' <summary>
    ''' Brushes start as Nothing and are not created in this code.
    ''' </summary>
    Private _GridBrush As SolidBrush = Nothing

    Private _BackColorBrush As SolidBrush = Nothing

#End Region

#Region " CableCreationTemporaryStorageVariables"
    Private _ChamferCornersItem As VeltaNoRibbonItem

    Private _ScalingItem As VeltaNoRibbonItem
#End Region

    Private _SetTextMaxWidthItem As VeltaNoRibbonItem

    Private _ScalingFactorItem As VeltaNoRibbonItem

    Private _FormatPainterItem As VeltaNoRibbonItem

#Region "PasteInsert Related"

#Region "OPRInsert related"
    ''' <summary>
    ''' OPR insertion state: the next connection point to insert at, and the OPR the insertion
    ''' copies from.
    ''' </summary>
    Private _NextOPRInsertionPoint As VeltaNoConnectionPoint = Nothing
    Private _SourceOPRForInsertionProcess As VeltaNoOPR

#End Region
    Private _NextOrientedConnectionsPosition As VeltaNoConnectionPoint = Nothing
    Private _OffPageElasticText As VeltaNoOffPageElasticText

    Private _ListBlockBeingInserted As VeltaNoListHeader
    ''' <summary>
    ''' An integer spacing adjustment for multi-phase paste, starting at zero.
    ''' </summary>
    Private _TempDeltaMultiPhaseSpacing As Integer = 0

#End Region
#Region "OrientedConnection Related"
    Private _OrientableConnectionPointsWindow As VeltaNoOrientedConnectionWindow

#End Region

    Private _DecreasePendingLayoutsOnMouseUp As Boolean = False
    Private _MoveCancelled As Boolean = False
    Private _StretchableLayoutItemBeingInserted As VeltaNoGraphicalEditorItem
    Private _ThumbnailGotInserted As Boolean = False
    Private _SelectedLayoutInstanceAbsolutePosition As Point

#End Region

#Region " Methods "

#Region " Private to the Object "

#Region "Initialisation and disposal"
    Private _SelectedTextFromMaxWidthCorner As VeltaNoGraphicalEditorItem = Nothing
    Private _MousePositionOnSelectedTextFromMaxWidthCorner As Point
    Private _CurrentSelectedMaxWidth As Integer
    Private _CurrentGdiGraphics3D As GDIGraphics3D
    Private _ModelBounds As Bounds3D
    ''' <summary>
    ''' The model transform starts as the identity, meaning no scaling or translation until it is
    ''' replaced.
    ''' </summary>
    Private _ModelTransform As Matrix4D = Matrix4D.Identity
#End Region

#End Region
    ''' <summary>
    ''' Auto-scroll state: where mouse capture began, the current absolute mouse position and the
    ''' step per scroll.
    ''' </summary>
    Private _InitialCaptureMousePosition As Point
    Private _CurrentAbsoluteMousePosition As Point
    Private _AutoScrollDelta As Integer
    ''' <summary>
    ''' Declared WithEvents so its Tick handler can be bound with a Handles clause. The constructor
    ''' sets its interval.
    ''' </summary>
    Private WithEvents _ScrollTimer As New Timer
    Private _DragOccuring As Boolean
#End Region
End Class
