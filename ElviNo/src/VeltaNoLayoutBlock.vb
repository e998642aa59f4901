' Implements a layout block: a rectangular graphical container whose size, insertion offsets,
' clearances, flags and active layer are stored as class property values and cached in fields
' until a reset or a property-change notification clears them. Its content is split over three
' child layer objects (background, main view and drill-hole pattern), and the drawing,
' hit-testing, export and child-adding code picks one of them by layer index. An expansion query
' runs against the parent work object and returns sub-layouts. These sub-layouts are drawn and
' exported one after another along the block's angle, and they widen its displayed area to the
' right. Query evaluation, ribbon commands, rail justification, snap axes and even spacing of
' children make up the rest of the block's behaviour.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text

''' <summary>
''' Caches in this class follow one pattern. A getter reloads from Me.Class(name, True) whenever its
''' property-definition field is Nothing; Width and Height also reload when their value is -1, and a
''' few caches use a Boolean flag instead. A setter or a reset marks a cache stale by clearing that
''' field, never by editing the cached value.
''' </summary>
Public Class VeltaNoLayoutBlock
    Inherits VeltaNoGraphicalBlock

    ''' <summary>
    ''' Holds the block's own rectangle before sub-layout expansion; GetDisplayedArea overwrites it
    ''' each time it runs.
    ''' </summary>
    Dim _NativeDisplayedArea As Rectangle
    ''' <summary>
    ''' These are the texts stored in the "Active layer" class property; ActiveLayer translates
    ''' between them and the Layers enum.
    ''' </summary>
    Const cstBackgroundLayerName As String = "Background"
    Const cstMainViewLayerName As String = "Main view"
    Const cstDrillHolePatternLayerName As String = "Drill hole pattern"
    ''' <summary>
    ''' The enum values double as positions in ChildrenLayers.List: BackGround is 0, MainView 1 and
    ''' DrillHolePattern 2. Layout, ElectricalPlan, Graphical and Top are aliases of MainView and
    ''' Ducting is an alias of BackGround, so they share those slots. Undefined (-1) is not a valid
    ''' position.
    ''' </summary>
    Public Enum Layers
        BackGround
        MainView
        DrillHolePattern
        Layout = MainView
        ElectricalPlan = MainView
        Graphical = MainView
        Top = MainView
        Ducting = BackGround
        Undefined = -1
    End Enum
    ''' <summary>
    ''' Passes the blank-creation flag straight to the base class; no layers are created and no size
    ''' or offsets are set by this class on this path.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Builds a new block under Parent. The base receives an empty sub-object list, the class name
    ''' and the flags; the position is then fixed at the origin before InitialiseLayoutBlock creates
    ''' the layers and sets the size. Width and Height default to 4000, but the parent-type rules in
    ''' InitialiseLayoutBlock can override them. FromDerivedClass suppresses the child-added
    ''' notification here and leaves it to the derived constructor.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal Width As Integer = 4000, Optional Height As Integer = 4000, Optional ByVal GraphicalBlockClassName As String = "Layout block", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing, Optional ParentWorkObject As VeltaNoWorkObject = Nothing)
        MyBase.New(Parent, New List(Of VeltaNoGraphicalObject), Nothing, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)
        SetPosition(New Point(0, 0), False)
        InitialiseLayoutBlock(Width, Height)
        ' The parent is notified only after the layers, size and template texts exist, so handlers
        ' see a fully initialised block.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    Public Overrides Sub AddSubObjects(SubObjects As List(Of VeltaNoGraphicalObject), ContextGraphicalElement As VeltaNoGraphicalElement, RefrencePosition As Point)
        'Does nothing in the case of the block as it is based on clasees and not successions
    End Sub
    ''' <summary>
    ''' Creates the three layer children, then sets size and expansion behaviour by parent type.
    ''' Select Case True applies only the first matching case. A terminal-strip parent gets a 0 x
    ''' 4000 block with sub-layouts expanding to the right. A PLC parent keeps the passed size but
    ''' also expands to the right. A location parent gets a fixed 40000 x 40000 area whatever size
    ''' was passed.
    ''' </summary>
    Protected Overridable Sub InitialiseLayoutBlock(ByVal Width As Integer, Height As Integer)

        ' The layer objects are created with this block as owner, and the variables are not used
        ' afterwards. Later code finds the layers by position among the children (0 background, 1
        ' main view, 2 drill-hole pattern), so the children order decides each layer's role, not
        ' these variable names.
        Dim MainViewLayer As New VeltaNoLayoutBlockLayer(Me)
        Dim BackGroundViewLayer As New VeltaNoLayoutBlockLayer(Me)
        Dim DrillHolePatternLayer As New VeltaNoLayoutBlockLayer(Me)

        ' Assigning Width goes through its setter, which stores the value in the class property
        ' and, for a rail or wire-duct parent, also sets that parent's Length.
        Me.Width = Width
        Me.Height = Height

        Select Case True
            Case TypeOf Parent Is VeltaNoTerminalStrip
                Me.Width = 0
                Me.Height = 4000
                ' 2000 is half of the 4000 height, so the displayed rectangle runs from Y = -2000
                ' to +2000 around the insertion point.
                YOffSet = 2000
                ' EvaluateQuery handles the upper-case form SHOWSUBLAYOUTS, which returns the
                ' parent work object's sub-elements to lay out.
                ExpensionQuery = "ShowSubLayouts"
                ExpandDirection = ExpandDirections.Right
            Case TypeOf Parent Is VeltaNoPLC
                ExpensionQuery = "ShowSubLayouts"
                ExpandDirection = ExpandDirections.Right
            Case Not ParentLocation Is Nothing
                Me.Width = 40000
                Me.Height = 40000
        End Select

        ' Template text objects are added only for blocks that are not placed directly under a
        ' location; the inherited CreateTextObjectsFromTemplates is overridden to do nothing, so
        ' this call is how a layout block gets them.
        If ParentLocation Is Nothing Then CreateTextObjectsFromTemplatesForLayout()
    End Sub
    ''' <summary>
    ''' Returns the unexpanded rectangle last computed by GetDisplayedArea; nothing is recomputed
    ''' here, so the value only changes when the displayed area is evaluated again.
    ''' </summary>
    Private ReadOnly Property NativeDisplayedArea As Rectangle
        Get
            Return _NativeDisplayedArea
        End Get
    End Property

#Region "Layout block geometry"
    ''' <summary>
    ''' -1 marks the width as not loaded. A width actually stored as -1 is indistinguishable from
    ''' this marker, so it is read again from the class property on every access.
    ''' </summary>
    Dim _CashedWidth As Integer = -1
    Dim _CashedWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' The getter reads the "Width" class property once and keeps it; a failing read, including a
    ''' missing definition or a value that does not convert to Integer, yields 0. The setter stores
    ''' the text form, clears the cache and copies the new width into a rail or wire-duct parent's
    ''' Length, so after a width change the parent's length equals the block width.
    ''' </summary>
    Public Overridable Property Width As Integer
        Get
            If _CashedWidth = -1 Or _CashedWidthPropertyDefinition Is Nothing Then
                _CashedWidthPropertyDefinition = Me.Class("Width", True)
                Try
                    _CashedWidth = _CashedWidthPropertyDefinition.GetValue(Me)
                Catch ex As Exception
                    _CashedWidth = 0
                End Try
            End If
            Return _CashedWidth
        End Get
        Set(value As Integer)
            ' Comparing with the getter first avoids a write and the parent-length update when
            ' nothing changes; the comparison also reloads the cache if it was stale.
            If value = Width Then Exit Property
            Me.Class("Width", True).SetValue(Me, value.ToString)
            ' Both cache markers are cleared so the next read returns what the class property
            ' holds after the write.
            _CashedWidth = -1
            _CashedWidthPropertyDefinition = Nothing
            'Set width if parent is rail
            If Not ParentRail Is Nothing Then ParentRail.Length = value

            'Set width if parent is wire duct
            If Not ParentWireDuct Is Nothing Then ParentWireDuct.Length = value
        End Set
    End Property
    Dim _CashedHeight As Integer = -1
    Dim _CashedHeightPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Uses the same lazy cache as Width, with the same -1 marker and 0 on a failing read. The
    ''' setter, however, always writes (even an unchanged value) and does not touch any parent
    ''' length.
    ''' </summary>
    Public Property Height As Integer
        Get
            If _CashedHeight = -1 Or _CashedHeightPropertyDefinition Is Nothing Then
                _CashedHeightPropertyDefinition = Me.Class("Height", True)
                Try
                    _CashedHeight = _CashedHeightPropertyDefinition.GetValue(Me)
                Catch ex As Exception
                    _CashedHeight = 0
                End Try
            End If
            Return _CashedHeight
        End Get
        Set(value As Integer)
            Me.Class("Height", True).SetValue(Me, value.ToString)
            _CashedHeight = -1
            _CashedHeightPropertyDefinition = Nothing
        End Set
    End Property
#End Region
#Region "Default geometry definition"
    ''' <summary>
    ''' Keeps the value the X cache held just before its latest reload;
    ''' UpdateBlockContentAfterOffsetChange subtracts it from the current offset to shift the
    ''' children.
    ''' </summary>
    Dim _CashedPreviousXOffSet As Integer
    Dim _CashedXOffSet As Integer
    Dim _CashedXOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Holds the distance from the block's left edge to its reference point, since GetDisplayedArea
    ''' places the left edge at -XOffSet. The getter reads blank stored text as 0 and converts the
    ''' text to Integer implicitly, and there is no Try around that conversion. The setter writes
    ''' the text and clears only the definition, so the next read reloads the value and records the
    ''' previous one.
    ''' </summary>
    Public Property XOffSet As Integer
        Get
            If _CashedXOffSetPropertyDefinition Is Nothing Then
                ' The old cached value is saved before the reload; on the very first load it is
                ' the field's default of 0.
                _CashedPreviousXOffSet = _CashedXOffSet
                _CashedXOffSetPropertyDefinition = Me.Class("Insertion point X offset", True)
                Dim XOffSetValueS As String = _CashedXOffSetPropertyDefinition.GetValue(Me)
                If XOffSetValueS.Trim = "" Then XOffSetValueS = "0"
                _CashedXOffSet = XOffSetValueS
            End If

            Return _CashedXOffSet
        End Get
        Set(value As Integer)
            Me.Class("Insertion point X offset", True).SetValue(Me, value.ToString)
            _CashedXOffSetPropertyDefinition = Nothing
        End Set
    End Property

    Dim _CashedPreviousYOffSet As Integer
    Dim _CashedYOffSet As Integer
    Dim _CashedYOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Mirrors XOffSet for the Y axis. The displayed rectangle starts at Y = -YOffSet, blank text
    ''' reads as 0, and each reload saves the prior value in _CashedPreviousYOffSet.
    ''' </summary>
    Public Property YOffSet As Integer
        Get
            If _CashedYOffSetPropertyDefinition Is Nothing Then
                _CashedPreviousYOffSet = _CashedYOffSet
                _CashedYOffSetPropertyDefinition = Me.Class("Insertion point Y offset", True)
                Dim YOffSetValueS As String = _CashedYOffSetPropertyDefinition.GetValue(Me)
                If YOffSetValueS.Trim = "" Then YOffSetValueS = "0"
                _CashedYOffSet = YOffSetValueS
            End If
            Return _CashedYOffSet
        End Get
        Set(value As Integer)
            Me.Class("Insertion point Y offset", True).SetValue(Me, value.ToString)
            _CashedYOffSetPropertyDefinition = Nothing
        End Set
    End Property
    Private Shared _ReferencePointCrossGraphics As GraphicsPath
    ''' <summary>
    ''' Shared cross marker, built once for all blocks: two 10-unit lines through the origin, each
    ''' running from -5 to +5 on its axis. StartFigure between them keeps the strokes as separate
    ''' figures, so no connecting segment is drawn from the end of the horizontal line to the start
    ''' of the vertical one.
    ''' </summary>
    Public Shared ReadOnly Property ReferencePointCrossGraphics As GraphicsPath
        Get

            If _ReferencePointCrossGraphics Is Nothing Then
                Dim HalfLineLenght As Integer = 5
                Dim HLeft As New Point(-HalfLineLenght, 0)
                Dim HRight As New Point(HalfLineLenght, 0)
                Dim VUp As New Point(0, -HalfLineLenght)
                Dim VDown As New Point(0, HalfLineLenght)
                _ReferencePointCrossGraphics = New GraphicsPath()
                _ReferencePointCrossGraphics.AddLine(HLeft, HRight)
                _ReferencePointCrossGraphics.StartFigure()
                _ReferencePointCrossGraphics.AddLine(VUp, VDown)
            End If

            Return _ReferencePointCrossGraphics
        End Get
    End Property
    Private Shared _ReferencePointBackGroundCirclePath As GraphicsPath
    ''' <summary>
    ''' Shared circle drawn behind the reference cross. With Radius 6 the bounding box is 13 x 13 (2
    ''' x 6 + 1) and starts at (-6, -6), so it spans -6 to +7 on both axes; an arc sweeping 360
    ''' degrees closes it into a full circle.
    ''' </summary>
    Private Shared ReadOnly Property ReferencePointBackGroundCirclePath As GraphicsPath
        Get

            If _ReferencePointBackGroundCirclePath Is Nothing Then
                Dim CircleBox As Rectangle
                Dim Radius As Integer = 6
                CircleBox = New Rectangle()
                CircleBox.Width = Radius * 2 + 1
                CircleBox.Height = CircleBox.Width
                CircleBox.X = -Radius
                CircleBox.Y = CircleBox.X
                _ReferencePointBackGroundCirclePath = New GraphicsPath
                _ReferencePointBackGroundCirclePath.AddArc(CircleBox, 0, 360)

            End If

            Return _ReferencePointBackGroundCirclePath
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Caches the layer children in their children-list order; the cache is rebuilt whenever it is
    ''' Nothing or empty.
    ''' </summary>
    Dim _ChildrenLayers As VeltaNoDictionary
    Private Shared _ClearanceBrush As SolidBrush
    ''' <summary>
    ''' Shared semi-transparent fill (alpha 128 of 255) for the clearance zone. It is created on
    ''' first use and reused by every block, so callers must not dispose it.
    ''' </summary>
    Private Shared ReadOnly Property ClearanceBrush As SolidBrush
        Get
            If _ClearanceBrush Is Nothing Then _ClearanceBrush = New SolidBrush(Color.FromArgb(128, 255, 106, 0))
            Return _ClearanceBrush
        End Get
    End Property
#Region "Layers"
    ''' <summary>
    ''' Collects the children that are layout-block layers and keeps their order, which
    ''' BackgroundViewLayer, MainViewLayer and DrillHolePatternLayer rely on when they take items 0,
    ''' 1 and 2. An empty result is not treated as a valid cache, so the next call scans the
    ''' children again.
    ''' </summary>
    Protected ReadOnly Property ChildrenLayers As VeltaNoDictionary
        Get
            If _ChildrenLayers Is Nothing OrElse _ChildrenLayers.Count = 0 Then
                _ChildrenLayers = New VeltaNoDictionary
                For Each CurrentChild As VeltaNoObject In Children.List
                    Dim ChildLayer As VeltaNoLayoutBlockLayer = TryCast(CurrentChild, VeltaNoLayoutBlockLayer)
                    If Not ChildLayer Is Nothing Then _ChildrenLayers.Add(ChildLayer)
                Next
            End If
            Return _ChildrenLayers
        End Get
    End Property
    Dim _CashedActiveLayer As Layers
    Dim _CashedActiveLayerPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' The getter maps the stored background and drill-hole names to their enum values, and any
    ''' other text, including an empty value, to MainView. It therefore only ever returns
    ''' BackGround, MainView or DrillHolePattern, never Undefined. The setter writes the main-view
    ''' name for MainView, its aliases and Undefined.
    ''' </summary>
    Public Property ActiveLayer As Layers
        Get
            If _CashedActiveLayerPropertyDefinition Is Nothing Then
                _CashedActiveLayerPropertyDefinition = Me.Class("Active layer", True)
                Dim CashedActiveLayerName As String = _CashedActiveLayerPropertyDefinition.GetValue(Me)
                Select Case CashedActiveLayerName
                    Case cstBackgroundLayerName
                        _CashedActiveLayer = Layers.BackGround
                    Case cstDrillHolePatternLayerName
                        _CashedActiveLayer = Layers.DrillHolePattern
                    Case Else
                        _CashedActiveLayer = Layers.MainView
                End Select
            End If
            Return _CashedActiveLayer
        End Get
        Set(value As Layers)
            Select Case value
                Case Layers.BackGround
                    Me.Class("Active layer", True).SetValue(Me, cstBackgroundLayerName)
                Case Layers.DrillHolePattern
                    Me.Class("Active layer", True).SetValue(Me, cstDrillHolePatternLayerName)
                Case Else
                    Me.Class("Active layer", True).SetValue(Me, cstMainViewLayerName)
            End Select
            _CashedActiveLayerPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Resolves the stored active layer to its layer object. Selection, hit testing and child
    ''' adding without a context use this stored choice; the draw and export methods take the layer
    ''' from the graphical context instead.
    ''' </summary>
    Public ReadOnly Property CurrentLayer As VeltaNoLayoutBlockLayer
        Get
            Select Case ActiveLayer
                Case Layers.BackGround
                    Return BackgroundViewLayer
                Case Layers.DrillHolePattern
                    Return DrillHolePatternLayer
                Case Else
                    Return MainViewLayer
            End Select
        End Get
    End Property
#End Region
#Region "Location"
    ''' <summary>
    ''' Each of these parent casts returns the parent only when it is of that type, otherwise
    ''' Nothing. A location parent triggers the large default size and enables GetRails and
    ''' GetWireDucts; a rail or wire-duct parent receives width changes as its Length.
    ''' </summary>
    Public ReadOnly Property ParentLocation As VeltaNoLocation
        Get
            Return TryCast(Me.Parent, VeltaNoLocation)
        End Get
    End Property
    Public ReadOnly Property ParentRail As VeltaNoRail
        Get
            Return TryCast(Me.Parent, VeltaNoRail)
        End Get
    End Property
    Public ReadOnly Property ParentWireDuct As VeltaNoWireDuct
        Get
            Return TryCast(Me.Parent, VeltaNoWireDuct)
        End Get
    End Property
    ''' <summary>
    ''' With a parent work object the label is that object's label plus " layout"; otherwise it is
    ''' the base label. A non-blank Name is appended in parentheses: a parent labelled K1 and Name
    ''' Front give "K1 layout (Front)". UseExtendedLabel only affects the base label.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Dim CashedDisplayedLabel As String = ""

            If Not ParentWorkObject Is Nothing Then CashedDisplayedLabel = ParentWorkObject.DisplayedLabel & " layout" Else CashedDisplayedLabel = MyBase.DisplayedLabel(UseExtendedLabel)


            If Name.Trim <> "" Then CashedDisplayedLabel &= " (" & Name & ")"

            Return CashedDisplayedLabel
        End Get
    End Property
    ''' <summary>
    ''' Appends the same Name suffix to the base label; for example, a base label "A-B" with Name
    ''' Top becomes "A-B (Top)".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional DisplayedParent As VeltaNoObject = Nothing, Optional UseExtendedLabel As Boolean = True, Optional Separator As String = "-") As String
        Get
            Dim CashedDisplayedLabel As String = MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)

            If Name.Trim <> "" Then CashedDisplayedLabel &= " (" & Name & ")"

            Return CashedDisplayedLabel
        End Get
    End Property
#End Region
#Region "Cashed layers"
    Dim _CashedBackgroundViewLayer As VeltaNoLayoutBlockLayer = Nothing
    ''' <summary>
    ''' The three layer accessors take fixed positions in ChildrenLayers (0 background, 1 main view,
    ''' 2 drill-hole pattern) and keep the result until a reset clears it. They need all three
    ''' layers to be present among the children.
    ''' </summary>
    Private ReadOnly Property BackgroundViewLayer As VeltaNoLayoutBlockLayer
        Get
            If _CashedBackgroundViewLayer Is Nothing Then _CashedBackgroundViewLayer = ChildrenLayers.List(0)
            Return _CashedBackgroundViewLayer
        End Get
    End Property
    Dim _CashedMainViewLayer As VeltaNoLayoutBlockLayer = Nothing
    Public ReadOnly Property MainViewLayer As VeltaNoLayoutBlockLayer
        Get
            If _CashedMainViewLayer Is Nothing Then _CashedMainViewLayer = ChildrenLayers.List(1)
            Return _CashedMainViewLayer
        End Get
    End Property
    Dim _CashedDrillHolePatternLayer As VeltaNoLayoutBlockLayer = Nothing
    Private ReadOnly Property DrillHolePatternLayer As VeltaNoLayoutBlockLayer
        Get
            If _CashedDrillHolePatternLayer Is Nothing Then _CashedDrillHolePatternLayer = ChildrenLayers.List(2)
            Return _CashedDrillHolePatternLayer
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Forwards an area selection to every object on the stored active layer, giving each one a
    ''' context that ends with that object. Selections are gathered through the
    ''' AlreadySelectedGraphicalContexts list handed to each child. The block itself is never
    ''' reported: the result is always None, and an exception simply ends the walk with whatever was
    ''' gathered so far.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(GraphicalContext As VeltaNoDictionary, SelectionArea As Rectangle, ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults
        Try
            ' A new list is created when the caller passes none; because the parameter is ByRef,
            ' the caller receives that list.
            If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

            For Each Child As VeltaNoGraphicalObject In CurrentLayer.AssociatedGraphicalObjects.List
                ' A new context is built from the incoming one for each child, and the child is
                ' appended, so every child's path ends with that child.
                Dim CurrentGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                CurrentGraphicalContext.Add(Child)
                Child.SelectionAreaHitTest(CurrentGraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
            Next
        Catch ex As Exception

        End Try
        Return SelectionAreaResults.None
    End Function
    Dim _CashedBackGroundPath As GraphicsPath
    ''' <summary>
    ''' Rectangle path of the displayed area in block coordinates. It is built on first use and
    ''' disposed by both reset methods, and callers clone it before transforming it.
    ''' </summary>
    Private ReadOnly Property BackGroundPath As GraphicsPath
        Get
            If _CashedBackGroundPath Is Nothing Then
                _CashedBackGroundPath = New GraphicsPath
                _CashedBackGroundPath.AddRectangle(DisplayedArea)
            End If
            Return _CashedBackGroundPath
        End Get
    End Property
    ''' <summary>
    ''' Ribbon items for the three layer buttons. SetActiveLayerByRibbonItem identifies a clicked
    ''' item by comparing references against these, and SetLayoutViewItemsStatus sets their Active
    ''' or Inactive state from ActiveLayer.
    ''' </summary>
    Private _BackgroundViewRibbonItem As VeltaNoRibbonItem
    Public Property BackgroundViewRibbonItem As VeltaNoRibbonItem
        Get
            Return _BackgroundViewRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _BackgroundViewRibbonItem = value
        End Set
    End Property

    Private _MainViewRibbonItem As VeltaNoRibbonItem
    Public Property MainViewRibbonItem As VeltaNoRibbonItem
        Get
            Return _MainViewRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _MainViewRibbonItem = value
        End Set
    End Property

    Private _DrillHolePatternViewRibbonItem As VeltaNoRibbonItem
    Public Property DrillHolePatternViewRibbonItem As VeltaNoRibbonItem
        Get
            Return _DrillHolePatternViewRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _DrillHolePatternViewRibbonItem = value
        End Set
    End Property
#Region "Layout block clearance"
#Region "Default clearance definition"
    Dim _CashedLeftClearance As Integer

    Dim _CashedLeftClearancePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Clearances are read from their class properties and implicitly converted to Integer, without
    ''' the blank-text handling the offsets have. Right, top and bottom follow the same pattern, and
    ''' all four are used to build ClearancePath.
    ''' </summary>
    Private Property LeftClearance As Integer
        Get
            If _CashedLeftClearancePropertyDefinition Is Nothing Then
                _CashedLeftClearancePropertyDefinition = Me.Class("Left clearance", True)
                _CashedLeftClearance = _CashedLeftClearancePropertyDefinition.GetValue(Me)
            End If
            Return _CashedLeftClearance
        End Get
        Set(value As Integer)
            Me.Class("Left clearance", True).SetValue(Me, value.ToString)
            _CashedLeftClearancePropertyDefinition = Nothing
        End Set
    End Property


    Dim _CashedRightClearance As Integer
    Dim _CashedRightClearancePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private Property RightClearance As Integer
        Get
            If _CashedRightClearancePropertyDefinition Is Nothing Then
                _CashedRightClearancePropertyDefinition = Me.Class("Right clearance", True)
                _CashedRightClearance = _CashedRightClearancePropertyDefinition.GetValue(Me)
            End If
            Return _CashedRightClearance
        End Get
        Set(value As Integer)
            Me.Class("Right clearance", True).SetValue(Me, value.ToString)
            _CashedRightClearancePropertyDefinition = Nothing
        End Set
    End Property


    Dim _CashedTopClearance As Integer
    Dim _CashedTopClearancePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private Property TopClearance As Integer
        Get
            If _CashedTopClearancePropertyDefinition Is Nothing Then
                _CashedTopClearancePropertyDefinition = Me.Class("Top clearance", True)
                _CashedTopClearance = _CashedTopClearancePropertyDefinition.GetValue(Me)
            End If
            Return _CashedTopClearance
        End Get
        Set(value As Integer)
            Me.Class("Top clearance", True).SetValue(Me, value.ToString)
            _CashedTopClearancePropertyDefinition = Nothing
        End Set
    End Property


    Dim _CashedBottomClearance As Integer
    Dim _CashedBottomClearancePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private Property BottomClearance As Integer
        Get
            If _CashedBottomClearancePropertyDefinition Is Nothing Then
                _CashedBottomClearancePropertyDefinition = Me.Class("Bottom clearance", True)
                _CashedBottomClearance = _CashedBottomClearancePropertyDefinition.GetValue(Me)
            End If
            Return _CashedBottomClearance
        End Get
        Set(value As Integer)
            Me.Class("Bottom clearance", True).SetValue(Me, value.ToString)
            _CashedBottomClearancePropertyDefinition = Nothing
        End Set
    End Property
    Dim _CashedClearancePath As GraphicsPath
    ''' <summary>
    ''' The clearance rectangle is the displayed rectangle grown by each clearance. Example: Width
    ''' 4000, Height 3000, offsets (2000, 1500), and clearances of 100 left, 200 right, 50 top and
    ''' 80 bottom give X = -2100, Y = -1580, width 4300 and height 3130. The bottom clearance
    ''' extends the low-Y edge. Sub-layout expansion is not included.
    ''' </summary>
    Private ReadOnly Property ClearancePath As GraphicsPath
        Get
            If _CashedClearancePath Is Nothing Then
                Dim ClearanceRectangle As Rectangle
                ClearanceRectangle = New Rectangle()
                ClearanceRectangle.Width = LeftClearance + Width + RightClearance
                ClearanceRectangle.Height = TopClearance + Height + BottomClearance
                ClearanceRectangle.Y = -YOffSet - BottomClearance
                ClearanceRectangle.X = -XOffSet - LeftClearance
                _CashedClearancePath = New GraphicsPath
                _CashedClearancePath.AddRectangle(ClearanceRectangle)
            End If
            Return _CashedClearancePath
        End Get
    End Property
#End Region
#End Region

    ''' <summary>
    ''' Extends the base path through the layout instance linked to this block, if there is one;
    ''' without an instance the base result is returned unchanged.
    ''' </summary>
    Public Overrides ReadOnly Property GraphicalObjectsPath(Optional CurrentPath As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Get
            CurrentPath = MyBase.GraphicalObjectsPath(CurrentPath)

            If Not LayoutInstance Is Nothing Then CurrentPath = LayoutInstance.GraphicalObjectsPath(CurrentPath)

            Return CurrentPath

        End Get
    End Property

#Region "Contour"
    Dim _CashedContourPath As GraphicsPath
    ''' <summary>
    ''' Separate cache of the same displayed-area rectangle as BackGroundPath, used for the
    ''' selection outline. It is cloned before any transformation and disposed by the reset methods.
    ''' </summary>
    Private ReadOnly Property ContourPath As GraphicsPath
        Get
            If _CashedContourPath Is Nothing Then
                _CashedContourPath = New GraphicsPath
                _CashedContourPath.AddRectangle(DisplayedArea)
            End If
            Return _CashedContourPath
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Once built, this cache is kept in step with child additions and removals by
    ''' AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes.
    ''' </summary>
    Dim _CashedChildrenLayoutInstances As VeltaNoDictionary
    ''' <summary>
    ''' Lists the child layout instances that have an InstanceOf, and deletes the ones without it
    ''' through DeleteFromLoad. After any deletion the whole scan starts again from an empty
    ''' dictionary. The loop ends only on a pass that finds no instance without InstanceOf, and that
    ''' pass's dictionary becomes the cache.
    ''' </summary>
    Public ReadOnly Property ChildrenLayoutInstances As VeltaNoDictionary
        Get
            If _CashedChildrenLayoutInstances Is Nothing Then
                _CashedChildrenLayoutInstances = New VeltaNoDictionary

                'This inner while loop was introduced due to unexpected behavior in term of redundancy due to the fact that in the loading process, the abortion of a layout instance would only remove the reference 
                'in the children collection of the abortion level parent but the children cash of the first parent in the chain would still reference it
                'with this inner loop, once a name layout instance is found, the check starts again even if some references were already made
                While True
                    _CashedChildrenLayoutInstances = New VeltaNoDictionary
                    Dim UnamedInstancesToDelete As VeltaNoDictionary = New VeltaNoDictionary
                    For Each CurrentChild As VeltaNoWorkObject In ChildrenWorkObjects.List
                        Dim CurrentChildLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentChild, VeltaNoLayoutInstance)

                        If Not CurrentChildLayoutInstance Is Nothing Then
                            If CurrentChildLayoutInstance.InstanceOf Is Nothing Then
                                UnamedInstancesToDelete.Add(CurrentChildLayoutInstance)
                            Else
                                _CashedChildrenLayoutInstances.Add(CurrentChildLayoutInstance)
                            End If
                        End If
                    Next

                    If UnamedInstancesToDelete.Count > 0 Then
                        For Each CurrentInstance As VeltaNoLayoutInstance In UnamedInstancesToDelete.List
                            CurrentInstance.DeleteFromLoad()
                        Next
                    Else
                        Exit While
                    End If

                End While
            End If
            Return _CashedChildrenLayoutInstances
        End Get
    End Property

#Region "Displayed area based on content"
    Dim _CashedDisplayedAreaBasedOnContent As Rectangle
    Dim _DisplayedAreaBasedOnContentCashed As Boolean = False
    ''' <summary>
    ''' Calls the base class's GetDisplayedArea directly, bypassing this class's override, and keeps
    ''' the result until a reset clears the flag. A Boolean flag is needed because Rectangle is a
    ''' structure and cannot be Nothing.
    ''' </summary>
    Public ReadOnly Property DisplayedAreaBasedOnContent As Rectangle
        Get
            If Not _DisplayedAreaBasedOnContentCashed Then
                _CashedDisplayedAreaBasedOnContent = MyBase.GetDisplayedArea
                _DisplayedAreaBasedOnContentCashed = True
            End If
            Return _CashedDisplayedAreaBasedOnContent
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Exposes the stored active layer to base-class code through the overridable
    ''' ActiveLayoutLayer.
    ''' </summary>
    Public Overrides ReadOnly Property ActiveLayoutLayer As VeltaNoLayoutBlock.Layers
        Get
            Return ActiveLayer
        End Get
    End Property
#Region "Expand"
    Dim _CashedQuery As String

    Dim _CashedQueryPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' Holds the query text that SetQuery runs to find sub-layouts, cached until its definition is
    ''' cleared. Changing the text does not rerun an existing query result; that happens only after
    ''' a reset removes the result or SetQuery is called.
    ''' </summary>
    Public Property ExpensionQuery As String
        Get
            If _CashedQueryPropertyDefinition Is Nothing Then
                _CashedQueryPropertyDefinition = Me.Class("Expand query", True)
                _CashedQuery = _CashedQueryPropertyDefinition.GetValue(Me)
            End If
            Return _CashedQuery
        End Get
        Set(value As String)
            _CashedQueryPropertyDefinition = Nothing
            Me.Class("Expand query", True).SetValue(Me, value)
        End Set
    End Property

    Dim _CashedDirection As ExpandDirections

    Dim _CashedDirectionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Unknown or empty stored text reads as Down, and the setter writes Down for any value other
    ''' than Up, Right or Left. Only Right changes the displayed area in
    ''' ApplyExpandingObjectsToDisplayedArea; drawing and export place sub-layouts along the block's
    ''' angle whatever the direction.
    ''' </summary>
    Public Overloads Property ExpandDirection As ExpandDirections
        Get
            If _CashedDirectionPropertyDefinition Is Nothing Then
                _CashedDirectionPropertyDefinition = Me.Class("Direction", True)
                Dim ExpandDirectionValueS As String = _CashedDirectionPropertyDefinition.GetValue(Me)
                Select Case ExpandDirectionValueS
                    Case cstUpDirection
                        _CashedDirection = ExpandDirections.Up
                    Case cstRightDirection
                        _CashedDirection = ExpandDirections.Right
                    Case cstLeftDirection
                        _CashedDirection = ExpandDirections.Left
                    Case Else
                        _CashedDirection = ExpandDirections.Down
                End Select
            End If
            Return _CashedDirection
        End Get
        Set(value As ExpandDirections)
            Select Case value
                Case ExpandDirections.Up
                    Me.Class("Direction", True).SetValue(Me, cstUpDirection)
                Case ExpandDirections.Right
                    Me.Class("Direction", True).SetValue(Me, cstRightDirection)
                Case ExpandDirections.Left
                    Me.Class("Direction", True).SetValue(Me, cstLeftDirection)
                Case Else
                    Me.Class("Direction", True).SetValue(Me, cstDownDirection)
            End Select
            _CashedDirectionPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents, so assigning this field wires the new result's Requeried event to
    ''' _CurrentQueryResult_Requeried and detaches the handler from the previous result.
    ''' </summary>
    Private WithEvents _QueryResult As VeltaNoQueryResult
    Private ReadOnly Property QueryResult As VeltaNoQueryResult
        Get
            Return _QueryResult
        End Get
    End Property

    ''' <summary>
    ''' Running offset shared by DrawExpandingObjects and GetExportedExpendingObjects. Each pass
    ''' resets it to (0, 0), and UpdatOffSet advances it after every sub-layout except the last.
    ''' </summary>
    Private Property ExpandingOffSet As Point
        Get
            Return _ExpandingOffSet
        End Get
        Set(value As Point)
            _ExpandingOffSet = value
        End Set
    End Property

    Dim _ExpandingOffSet As Point = Nothing
    Dim _SubLayouts As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' The list is rebuilt when it is missing, when there is no query result, or when the result
    ''' count differs from the cached count. For each work object in the result, the first of its
    ''' child layouts is taken; non-work objects and objects without layouts add nothing. If any
    ''' result object has no layout the counts never match, so the list is rebuilt on every access.
    ''' </summary>
    Public ReadOnly Property SubLayouts As VeltaNoDictionary
        Get
            If _SubLayouts Is Nothing OrElse QueryResult Is Nothing OrElse (Not _SubLayouts Is Nothing AndAlso Not QueryResult Is Nothing AndAlso QueryResult.ResultList.Count <> _SubLayouts.Count) Then
                _SubLayouts = New VeltaNoDictionary

                ' Running the query here lets the first access work without an explicit SetQuery
                ' call. QueryResult can still stay Nothing, for example when the block has no
                ' parent work object, and then the list stays empty.
                If QueryResult Is Nothing Then SetQuery()

                If Not QueryResult Is Nothing Then
                    For Each CurrentObject As VeltaNoObject In QueryResult.ResultList
                        Dim CurrentWO As VeltaNoWorkObject = TryCast(CurrentObject, VeltaNoWorkObject)
                        If Not CurrentWO Is Nothing Then
                            If CurrentWO.ChildrenLayouts.Count > 0 Then
                                _SubLayouts.Add(CurrentWO.ChildrenLayouts.List(0))
                            End If
                        End If
                    Next
                End If
            End If
            Return _SubLayouts

        End Get
    End Property
#End Region

    Dim _CashedLayoutInstance As VeltaNoLayoutInstance
    Dim _LayoutInstanceCashed As Boolean = False
    ''' <summary>
    ''' The instance showing this block is the first object linked to it through "LayoutInstanceOf"
    ''' in the TO direction. A separate flag marks the cache as loaded, so a block without an
    ''' instance caches Nothing instead of querying its links on every call; ResetCashedValues
    ''' clears the flag.
    ''' </summary>
    Public Overridable ReadOnly Property LayoutInstance As VeltaNoLayoutInstance
        Get
            If Not _LayoutInstanceCashed Then
                Dim LayoutInstanceLinks = LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "LayoutInstanceOf")

                If LayoutInstanceLinks.Count > 0 Then
                    _CashedLayoutInstance = LayoutInstanceLinks.List(0)
                Else
                    _CashedLayoutInstance = Nothing
                End If

                _LayoutInstanceCashed = True
            End If
            Return _CashedLayoutInstance
        End Get
    End Property

    Dim _CashedShowDimensions As Boolean
    Dim _CashedShowDimensionsPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Controls whether dimension objects are shown. HitTest checks only this block's flag, whereas
    ''' drawing uses ShouldDrawDimensions, which requires the flag on every layout block and layout
    ''' representation in the context.
    ''' </summary>
    Private Property ShowDimensions As Boolean
        Get
            If _CashedShowDimensionsPropertyDefinition Is Nothing Then
                _CashedShowDimensionsPropertyDefinition = Me.Class("Show dimensions", True)
                Dim ShowDimensionValueS As String = _CashedShowDimensionsPropertyDefinition.GetValue(Me)
                ' The flag is stored as text; only cstVeltaNoTRUE reads as True.
                If ShowDimensionValueS = cstVeltaNoTRUE Then _CashedShowDimensions = True Else _CashedShowDimensions = False
            End If
            Return _CashedShowDimensions
        End Get
        Set(value As Boolean)
            ' Booleans are written as cstVeltaNoTRUE or cstVeltaNoFALSE so that the getters' text
            ' comparison reads them back correctly.
            Select Case value
                Case True
                    Me.Class("Show dimensions", True).SetValue(Me, cstVeltaNoTRUE)
                Case Else
                    Me.Class("Show dimensions", True).SetValue(Me, cstVeltaNoFALSE)
            End Select
            _CashedShowDimensionsPropertyDefinition = Nothing
        End Set
    End Property
    Private Property _CashedOpaqueBackground As Boolean

    Private Property _CashedOpaqueBackgroundPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' When True, DrawBackGround fills the displayed rectangle before the background objects are
    ''' drawn, and GetExportedBackGround emits a wipe-out shape. Any stored text other than
    ''' cstVeltaNoTRUE, including empty text, reads as False.
    ''' </summary>
    Public Property OpaqueBackground As Boolean
        Get
            If _CashedOpaqueBackgroundPropertyDefinition Is Nothing Then
                _CashedOpaqueBackgroundPropertyDefinition = Me.Class("Opaque background", True)
                Dim OpaqueBackgroundS As String = _CashedOpaqueBackgroundPropertyDefinition.GetValue(Me)
                If OpaqueBackgroundS = cstVeltaNoTRUE Then _CashedOpaqueBackground = True Else _CashedOpaqueBackground = False
            End If
            Return _CashedOpaqueBackground
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    Me.Class("Opaque background", True).SetValue(Me, cstVeltaNoTRUE)
                Case Else
                    Me.Class("Opaque background", True).SetValue(Me, cstVeltaNoFALSE)
            End Select
            _CashedOpaqueBackgroundPropertyDefinition = Nothing
        End Set
    End Property
    Private Property _CashedUseBackgroundColor As Boolean

    Private Property _CashedUseBackgroundColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' Chooses the fill colour for an opaque background: BackgroundColor when True, otherwise the
    ''' view's BackColor. DrawBackGroundColor does nothing unless this is True.
    ''' </summary>
    Public Property UseBackgroundColor As Boolean
        Get
            If _CashedUseBackgroundColorPropertyDefinition Is Nothing Then
                _CashedUseBackgroundColorPropertyDefinition = Me.Class("Use background color", True)
                Dim UseBackgroundColorS As String = _CashedUseBackgroundColorPropertyDefinition.GetValue(Me)
                If UseBackgroundColorS = cstVeltaNoTRUE Then _CashedUseBackgroundColor = True Else _CashedUseBackgroundColor = False
            End If
            Return _CashedUseBackgroundColor
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    Me.Class("Use background color", True).SetValue(Me, cstVeltaNoTRUE)
                Case Else
                    Me.Class("Use background color", True).SetValue(Me, cstVeltaNoFALSE)
            End Select
            _CashedUseBackgroundColorPropertyDefinition = Nothing
        End Set
    End Property
    Dim _CashedBackgroundColor As Color = Nothing
    Dim _CashedBackgroundColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' The colour is stored as the decimal text of its ARGB integer. The dark-mode conversion is
    ''' applied once, when the value is loaded, so toggling Session.DarkMode has no effect until the
    ''' cache is cleared. The monochrome print colour is recomputed from the cached colour on every
    ''' call.
    ''' </summary>
    Public Overridable Property BackgroundColor As Color
        Get
            If _CashedBackgroundColorPropertyDefinition Is Nothing Then
                _CashedBackgroundColorPropertyDefinition = Me.Class("Background color", True)
                _CashedBackgroundColor = Color.FromArgb(_CashedBackgroundColorPropertyDefinition.GetValue(Me))
                If Session.DarkMode Then _CashedBackgroundColor = VeltaNoCommonControlTools.GetDarkModeColorForFillColor(_CashedBackgroundColor)
            End If

            If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
                ' The grey level is the plain average of R, G and B; for example, (200 + 100 + 0)
                ' / 3 = 100. The division yields a Double that is rounded into the Integer, and
                ' the three-argument FromArgb returns a fully opaque grey, dropping the stored
                ' alpha.
                Dim GrayScaleValue As Integer = (Convert.ToInt32(_CashedBackgroundColor.R) + Convert.ToInt32(_CashedBackgroundColor.G) + Convert.ToInt32(_CashedBackgroundColor.B)) / 3
                Return Color.FromArgb(GrayScaleValue, GrayScaleValue, GrayScaleValue)
            End If

            Return _CashedBackgroundColor
        End Get
        Set(value As Color)
            ' ToArgb packs alpha and RGB into one Integer, so alpha is kept in storage.
            Me.Class("Background color", True).SetValue(Me, value.ToArgb.ToString)
            _CashedBackgroundColorPropertyDefinition = Nothing
        End Set
    End Property
#Region "Location retriving"

    ''' <summary>
    ''' Returns the parent location when the block sits directly under one; otherwise asks the
    ''' parent work object, and returns Nothing when neither exists. IncludeItSelf does not change
    ''' the result.
    ''' </summary>
    Public Overrides ReadOnly Property LocatedIn(Optional ByVal IncludeItSelf As Boolean = False) As VeltaNoLocation
        Get
            If Not ParentLocation Is Nothing Then
                Return ParentLocation
            Else
                If Not ParentWorkObject Is Nothing Then
                    Return ParentWorkObject.LocatedIn
                End If
            End If
            Return Nothing
        End Get
    End Property
#End Region

#Region "Navigation properties"
    ''' <summary>
    ''' The block is navigational only when it is not a root object and has a parent work object
    ''' that is not itself a root object.
    ''' </summary>
    Public Overrides ReadOnly Property IsNavigationalObject As Boolean
        Get
            Select Case True
                Case IsRootObject, ParentWorkObject Is Nothing, ParentWorkObject.IsRootObject
                    Return False
                Case Else
                    Return True
            End Select
        End Get

    End Property

    ''' <summary>
    ''' Reuses the parent work object's navigation objects; without a parent work object an empty
    ''' dictionary is returned.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim CurrentPath As New VeltaNoDictionary
            If Not ParentWorkObject Is Nothing Then CurrentPath = ParentWorkObject.NavigationObjects


            Return CurrentPath

        End Get
    End Property


#End Region
    Private _CashedLayoutRepresentations As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Objects linked to this block through "LayoutReprentationOf" in the TO direction, cached
    ''' until ResetCashedValues runs; DeleteObject deletes each of them along with the block.
    ''' </summary>
    Public ReadOnly Property LayoutRepresentations As VeltaNoDictionary
        Get
            If _CashedLayoutRepresentations Is Nothing Then
                _CashedLayoutRepresentations = LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "LayoutReprentationOf")
            End If

            Return _CashedLayoutRepresentations
        End Get
    End Property

    Private Property _CashedPinOutBlock As Boolean

    Private Property _CashedPinOutBlockPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' Marks the block as a pin-out block, which changes its first-level label and which catalogue
    ''' layout blocks MapObjectWithCatalogueItem keeps. The setter compares with the current value
    ''' first and returns without writing when the definition lookup gives Nothing.
    ''' </summary>
    Public Property PinOutBlock As Boolean
        Get
            If _CashedPinOutBlockPropertyDefinition Is Nothing Then
                _CashedPinOutBlockPropertyDefinition = Me.Class("Pin-out block", True)
                Dim PinOutBlockS As String = _CashedPinOutBlockPropertyDefinition.GetValue(Me)
                If PinOutBlockS = cstVeltaNoTRUE Then _CashedPinOutBlock = True Else _CashedPinOutBlock = False
            End If
            Return _CashedPinOutBlock
        End Get
        Set(value As Boolean)
            If PinOutBlock = value Then Exit Property
            _CashedPinOutBlockPropertyDefinition = Me.Class("Pin-out block", True)
            If _CashedPinOutBlockPropertyDefinition Is Nothing Then Exit Property
            Select Case value
                Case True
                    _CashedPinOutBlockPropertyDefinition.SetValue(Me, cstVeltaNoTRUE)
                Case Else
                    _CashedPinOutBlockPropertyDefinition.SetValue(Me, cstVeltaNoFALSE)
            End Select
            _CashedPinOutBlockPropertyDefinition = Nothing
        End Set
    End Property
#Region "HitTest"
    ''' <summary>
    ''' Tests the children first and the block's own rectangle last. Children are visited in
    ''' ChildrenGraphicalObjects order, but only those linked to the stored active layer, and
    ''' dimension objects only when ShowDimensions is on. The first child that reports a hit wins,
    ''' and because Context is ByRef it is replaced by that child's context so the caller receives
    ''' the full path. Only when no child is hit is the rectangle transformed to screen space and
    ''' tested; a hit there returns the block itself.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, AbsoluteMousePosition As Point, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, SelectedObjects As VeltaNoSelectedUIItemList, Optional ConsiderScale As Boolean = True, Optional SurfaceTest As Boolean = False, Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        ' A hidden block and its children can never be hit.
        If Not [Displayed] Then Return Nothing

        Dim CurrentHitTestResult As VeltaNoGraphicalElement = Nothing


        For ChildIndex As Integer = 0 To ChildrenGraphicalObjects.Count - 1
            Dim CurrentChildGraphicalObject As VeltaNoGraphicalElement = ChildrenGraphicalObjects.List(ChildIndex)
            'We only hit test elements belonging to the current layer
            If CurrentLayer.AssociatedGraphicalObjects.ContainsKey(CurrentChildGraphicalObject.ID) Then

                Dim CurrentChildGraphicalElement As VeltaNoDimensionObject = TryCast(CurrentChildGraphicalObject, VeltaNoDimensionObject)
                If (CurrentChildGraphicalElement Is Nothing OrElse ShowDimensions) Then
                    Dim ElementGraphicalContext = New VeltaNoDictionary(Context)
                    ElementGraphicalContext.Add(CurrentChildGraphicalObject)

                    CurrentHitTestResult = CurrentChildGraphicalObject.HitTest(ElementGraphicalContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, 1, ShowEmptyAttributeNames, Nothing, MarginOffSet)

                    'Return the graphical context is the item is selected
                    If Not CurrentHitTestResult Is Nothing Then

                        Context = ElementGraphicalContext
                        Return CurrentHitTestResult
                    End If
                End If
            End If
        Next

        Dim CurrentGraphicsPath As GraphicsPath

        CurrentGraphicsPath = New GraphicsPath
        CurrentGraphicsPath.AddRectangle(DisplayedArea(CurrentGraphicalElement))

        Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)

        Dim XScale As Single
        Dim YScale As Single
        ' With a parent element and ConsiderScale, the parent chain's combined scales are
        ' multiplied by the zoom, separately for X and for Y (the True argument); otherwise the
        ' zoom alone applies. Example: a combined X scale of 0.5 at zoom 2 gives an XScale of 1.
        If Not ParentGraphicalElement Is Nothing And ConsiderScale Then
            XScale = ParentGraphicalElement.GetCombinedScalesEx() * ZoomRatio
            YScale = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio

        Else
            XScale = ZoomRatio
            YScale = ZoomRatio

        End If

        Dim RelativePosition As Point = GetContextPosition(Context)

        CurrentGraphicsPath = GetScaledAndTranslatedPath(CurrentGraphicsPath, XScale, YScale, CurrentContextAngle, RelativePosition)
        ' The margin offset is applied after scaling, using the zoom multiplied by the top
        ' element's scale.
        CurrentGraphicsPath = GetPathOffSetted(CurrentGraphicsPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)

        If CurrentHitTestResult Is Nothing Then
            If CurrentGraphicsPath.IsVisible(AbsoluteMousePosition) Then CurrentHitTestResult = Me
        End If

        ' This temporary path is rebuilt on every test and disposed here; only the cached paths
        ' are kept between calls.
        CurrentGraphicsPath.Dispose()

        Return CurrentHitTestResult

    End Function

#End Region
#Region "Reset methods"
    ''' <summary>
    ''' Clears every cache this class keeps, but only after the base reset succeeds; a False from
    ''' the base stops the reset and is returned unchanged. Cached GraphicsPath and pen objects are
    ''' disposed before they are dropped, since they wrap GDI+ resources. The query result is
    ''' removed and the sub-layouts are reset, so the next access runs the query again.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedHeight = -1
        _CashedHeightPropertyDefinition = Nothing
        _CashedWidth = -1
        _CashedWidthPropertyDefinition = Nothing

        _CashedXOffSetPropertyDefinition = Nothing
        _CashedYOffSetPropertyDefinition = Nothing

        _CashedBackgroundViewLayer = Nothing
        _CashedMainViewLayer = Nothing
        _CashedDrillHolePatternLayer = Nothing
        _CashedActiveLayerPropertyDefinition = Nothing


        If Not _CashedBackGroundPath Is Nothing Then
            _CashedBackGroundPath.Dispose()
            _CashedBackGroundPath = Nothing
        End If

        If Not _CashedClearancePath Is Nothing Then
            _CashedClearancePath.Dispose()
            _CashedClearancePath = Nothing
        End If

        _CashedLeftClearancePropertyDefinition = Nothing
        _CashedRightClearancePropertyDefinition = Nothing
        _CashedTopClearancePropertyDefinition = Nothing
        _CashedBottomClearancePropertyDefinition = Nothing

        If Not _CashedContourPath Is Nothing Then
            _CashedContourPath.Dispose()
            _CashedContourPath = Nothing
        End If

        If Not _CashedContourPen Is Nothing Then
            _CashedContourPen.Dispose()
            _CashedContourPen = Nothing
        End If

        If Not _CashedSelectedContourPen Is Nothing Then
            _CashedSelectedContourPen.Dispose()
            _CashedSelectedContourPen = Nothing
        End If

        ' Layer children are reset here only when ResetChildrenCash is False, and each receives
        ' False; when it is True this code does not visit the layers.
        If Not ResetChildrenCash Then
            For Each CurrentChildLink As VeltaNoCompositionLink In _Children.List
                Dim CurrentChild As VeltaNoLayoutBlockLayer = TryCast(CurrentChildLink.Child, VeltaNoLayoutBlockLayer)
                If Not CurrentChild Is Nothing Then CurrentChild.ResetCashedValues(False, AlreadyResetObjects)
            Next
        End If

        _ChildrenLayers = Nothing
        _CashedChildrenLayoutInstances = Nothing
        _DisplayedAreaBasedOnContentCashed = False
        _CashedQueryPropertyDefinition = Nothing
        _CashedDirectionPropertyDefinition = Nothing

        ' Sub-layouts are reset before _SubLayouts is cleared, because after that nothing here
        ' would still reference them.
        If Not _SubLayouts Is Nothing Then
            For Each CurrentSubLayout As VeltaNoLayoutBlock In _SubLayouts.List
                If Not CurrentSubLayout Is Nothing Then CurrentSubLayout.ResetCashedValues(True, AlreadyResetObjects)
            Next

        End If
        _SubLayouts = Nothing
        ' The result is removed before the reference is dropped; setting the WithEvents field to
        ' Nothing also unhooks its Requeried handler.
        If Not _QueryResult Is Nothing Then
            _QueryResult.Remove()
            _QueryResult = Nothing
        End If
        _LayoutInstanceCashed = False
        _CashedShowDimensionsPropertyDefinition = Nothing
        _DisplayedAreaCashed = False
        _CashedOpaqueBackgroundPropertyDefinition = Nothing
        _CashedLayoutRepresentations = Nothing
        _CashedUseBackgroundColorPropertyDefinition = Nothing
        _CashedBackgroundColorPropertyDefinition = Nothing
        _CashedPinOutBlockPropertyDefinition = Nothing

        Return True
    End Function
    ''' <summary>
    ''' A narrower reset covering geometry and appearance. It drops sizes, offsets, layer
    ''' references, paths, pens and displayed-area flags, and resets every layer. Clearance values,
    ''' the query and sub-layouts, the layout instance and the Boolean flags stay cached. Like the
    ''' full reset, it returns False and does nothing more when the base reset refuses.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        _CashedHeight = -1
        _CashedHeightPropertyDefinition = Nothing
        _CashedWidth = -1
        _CashedWidthPropertyDefinition = Nothing
        _CashedXOffSetPropertyDefinition = Nothing
        _CashedYOffSetPropertyDefinition = Nothing

        _CashedBackgroundViewLayer = Nothing
        _CashedMainViewLayer = Nothing
        _CashedDrillHolePatternLayer = Nothing
        _CashedActiveLayerPropertyDefinition = Nothing


        If Not _CashedBackGroundPath Is Nothing Then
            _CashedBackGroundPath.Dispose()
            _CashedBackGroundPath = Nothing
        End If

        If Not _CashedClearancePath Is Nothing Then
            _CashedClearancePath.Dispose()
            _CashedClearancePath = Nothing
        End If


        If Not _CashedContourPath Is Nothing Then
            _CashedContourPath.Dispose()
            _CashedContourPath = Nothing
        End If

        If Not _CashedContourPen Is Nothing Then
            _CashedContourPen.Dispose()
            _CashedContourPen = Nothing
        End If

        If Not _CashedSelectedContourPen Is Nothing Then
            _CashedSelectedContourPen.Dispose()
            _CashedSelectedContourPen = Nothing
        End If

        ' _ChildrenLayers is not cleared by this method, so the loop covers the same layers that
        ' were cached before the reset.
        For Each CurrentLayer As VeltaNoLayoutBlockLayer In ChildrenLayers.List
            CurrentLayer.ResetCashedValues(False, AlreadyResetObjects)
        Next

        _DisplayedAreaBasedOnContentCashed = False
        _DisplayedAreaCashed = False

        Return True

    End Function

    ''' <summary>
    ''' Matches the changed definition by reference against the ones currently cached, so a
    ''' definition that has not been loaded since the last reset matches nothing. The X and Y
    ''' offsets are not handled here; RaiseEvent_ObjectValueChanged handles them by property name.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' A width or height change runs the graphical reset, which also disposes the paths built
        ' from the old size.
        If ReferencePropertyDefinition Is _CashedHeightPropertyDefinition Then
            'if heightmust update and how it connects to the line widtg and length properties
            _CashedHeightPropertyDefinition = Nothing
            _CashedHeight = -1
            ResetGraphicalCashes(False)
        End If
        If ReferencePropertyDefinition Is _CashedWidthPropertyDefinition Then
            'if heightmust update and how it connects to the line widtg and length properties
            _CashedWidthPropertyDefinition = Nothing
            _CashedWidth = -1
            ResetGraphicalCashes(False)
        End If
        If ReferencePropertyDefinition Is _CashedActiveLayerPropertyDefinition Then

            _CashedActiveLayerPropertyDefinition = Nothing

        End If
        ' A clearance change needs the full reset, because ResetGraphicalCashes keeps the
        ' clearance definitions cached.
        If ReferencePropertyDefinition Is _CashedLeftClearancePropertyDefinition Then
            ResetCashedValues(False)

        End If
        If ReferencePropertyDefinition Is _CashedRightClearancePropertyDefinition Then
            ResetCashedValues(False)

        End If
        If ReferencePropertyDefinition Is _CashedTopClearancePropertyDefinition Then
            ResetCashedValues(False)

        End If
        If ReferencePropertyDefinition Is _CashedBottomClearancePropertyDefinition Then
            ResetCashedValues(False)

        End If
        ' A new query or direction needs the full reset, which removes the old query result and
        ' drops the sub-layouts.
        If ReferencePropertyDefinition Is _CashedQueryPropertyDefinition Then
            ResetCashedValues(False)

        End If
        If ReferencePropertyDefinition Is _CashedDirectionPropertyDefinition Then
            ResetCashedValues(False)

        End If
        If ReferencePropertyDefinition Is _CashedShowDimensionsPropertyDefinition Then
            ResetCashedValues(False)

        End If
        If ReferencePropertyDefinition Is _CashedOpaqueBackgroundPropertyDefinition Then
            ResetCashedValues(False)

        End If
        ' A colour, background-use or pin-out change only drops that property's own definition;
        ' the next read picks up the new value.
        If ReferencePropertyDefinition Is _CashedUseBackgroundColorPropertyDefinition Then
            _CashedUseBackgroundColorPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedBackgroundColorPropertyDefinition Then
            _CashedBackgroundColorPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedPinOutBlockPropertyDefinition Then
            _CashedPinOutBlockPropertyDefinition = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Updates the layout-instance cache without a rescan, but only when it is already built: an
    ''' added layout instance is inserted unless its ID is already present. An unbuilt cache is left
    ''' alone and is filled on the next access.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If Not _CashedChildrenLayoutInstances Is Nothing Then
            Dim AddedLayoutInstance As VeltaNoLayoutInstance = TryCast(AddedObject, VeltaNoLayoutInstance)
            If Not AddedLayoutInstance Is Nothing AndAlso Not _CashedChildrenLayoutInstances.ContainsKey(AddedLayoutInstance.ID) Then _CashedChildrenLayoutInstances.Add(AddedLayoutInstance)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the add case: when the cache is built, a removed layout instance is taken out if its
    ''' ID is present.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If Not _CashedChildrenLayoutInstances Is Nothing Then
            Dim RemovedLayoutInstance As VeltaNoLayoutInstance = TryCast(RemovedObject, VeltaNoLayoutInstance)
            If Not RemovedLayoutInstance Is Nothing AndAlso _CashedChildrenLayoutInstances.ContainsKey(RemovedLayoutInstance.ID) Then _CashedChildrenLayoutInstances.Remove(RemovedLayoutInstance)
        End If
    End Sub

    ''' <summary>
    ''' The block's rectangle starts at (-XOffSet, -YOffSet) with the stored Width and Height, so
    ''' the reference point sits XOffSet from the left edge and YOffSet from the low-Y edge.
    ''' Example: Width 4000, Height 4000 and offsets of 2000 and 2000 give (-2000, -2000, 4000,
    ''' 4000). The rectangle is saved in _NativeDisplayedArea before the sub-layouts widen it.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim DisplayedArea As Rectangle
        DisplayedArea = New Rectangle()
        DisplayedArea.X = -XOffSet
        DisplayedArea.Y = -YOffSet
        DisplayedArea.Width = Width
        DisplayedArea.Height = Height

        _NativeDisplayedArea = DisplayedArea
        DisplayedArea = ApplyExpandingObjectsToDisplayedArea(DisplayedArea)

        Return DisplayedArea
    End Function

    ''' <summary>
    ''' When the expansion direction is Right, the width grows by each sub-layout's displayed width;
    ''' with two sub-layouts 1000 and 1500 wide, a width of 4000 becomes 6500. Left, Up and Down
    ''' leave the rectangle unchanged. If SetQuery still leaves no query result, the rectangle is
    ''' returned as it came in.
    ''' </summary>
    Private Function ApplyExpandingObjectsToDisplayedArea(CurrentDisplayedArea As Rectangle) As Rectangle
        If QueryResult Is Nothing Then
            SetQuery()
            If QueryResult Is Nothing Then Return CurrentDisplayedArea
        End If

        For Each CurrentLayoutSubblock As VeltaNoLayoutBlock In SubLayouts.List
            Select Case ExpandDirection
                Case ExpandDirections.Right
                    CurrentDisplayedArea.Width = CurrentDisplayedArea.Width + CurrentLayoutSubblock.DisplayedArea.Width
                Case ExpandDirections.Left

                Case ExpandDirections.Up

                Case ExpandDirections.Down

            End Select
        Next
        Return CurrentDisplayedArea
    End Function
    ''' <summary>
    ''' Moves the reference point by RelativePoint in block coordinates and returns the old offsets
    ''' minus the new ones, which is the move negated. Example: offsets (100, 50) and RelativePoint
    ''' (20, -10) give new offsets (120, 40) and a result of (-20, 10). The instance showing the
    ''' block is reset so it picks up the new offsets.
    ''' </summary>
    Public Overrides Function SetInsertionPoint(ByVal RelativePoint As Point) As Point
        Dim CurrentXOffSet As Integer = XOffSet
        Dim CurrentYOffSet As Integer = YOffSet

        ' The XOffSet on the right is read before the assignment and so is the old cached value;
        ' the setter then clears the cache, so the Difference line reads the stored new value.
        XOffSet = RelativePoint.X + XOffSet
        YOffSet = RelativePoint.Y + YOffSet

        Dim Difference As Point
        Difference = New Point(CurrentXOffSet - XOffSet, CurrentYOffSet - YOffSet)

        If Not LayoutInstance Is Nothing Then LayoutInstance.ResetCashedValues(False)

        Return Difference
    End Function

    ''' <summary>
    ''' Presets for SetInsertionPoint that place the reference point at the centre or at the middle
    ''' of one edge.
    ''' </summary>
    Public Enum DefaultInsertionPointPositions
        FullCenter
        CenterTop
        CenterBottom
        CenterLeft
        CenterRight
    End Enum

    ''' <summary>
    ''' Sets both offsets from the current size. CInt rounds halves to even, so a width of 4001
    ''' gives an X offset of 2000 and a width of 4003 gives 2002. CenterTop puts the reference point
    ''' on the high-Y edge (the rectangle runs from -Height to 0), CenterBottom on the low-Y edge,
    ''' CenterLeft on the left edge and CenterRight on the right edge.
    ''' </summary>
    Public Overloads Sub SetInsertionPoint(ByVal DefaultInsertionPointPosition As DefaultInsertionPointPositions)
        Select Case DefaultInsertionPointPosition
            Case DefaultInsertionPointPositions.FullCenter
                XOffSet = CInt(Width / 2)
                YOffSet = CInt(Height / 2)
            Case DefaultInsertionPointPositions.CenterTop
                XOffSet = CInt(Width / 2)
                YOffSet = Height
            Case DefaultInsertionPointPositions.CenterBottom
                XOffSet = CInt(Width / 2)
                YOffSet = 0
            Case DefaultInsertionPointPositions.CenterLeft
                XOffSet = 0
                YOffSet = CInt(Height / 2)
            Case DefaultInsertionPointPositions.CenterRight
                XOffSet = Width
                YOffSet = CInt(Height / 2)
        End Select

        If Not LayoutInstance Is Nothing Then LayoutInstance.ResetCashedValues(False)
    End Sub
#Region "Draw"
    ''' <summary>
    ''' Paints the block for the layer chosen by the context, in this order: the background (opaque
    ''' fill plus background objects) unless the layer is the drill-hole pattern; then, for any
    ''' layer except the background, the sub-layouts and the layer's objects; then, on the
    ''' drill-hole layer, the main view's layout instances; and finally the contour. Layer objects
    ''' are walked from last to first, so the first object in the list ends up on top. Dimension
    ''' objects are drawn only when ShouldDrawDimensions allows them along the whole context.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        If Not [Displayed] Then Exit Sub
        ' The layer index comes from the graphical context rather than from ActiveLayer, and is
        ' used directly as a position in ChildrenLayers.
        Dim ActiveLayerNumber As Integer = GetContextActiveLayer(Context)
        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(ActiveLayerNumber)

        If ActiveLayerNumber <> Layers.DrillHolePattern Then DrawBackGround(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, 0, SourceScale, SourcePosition, MarginOffSet)

        If CurrentLayer IsNot BackgroundViewLayer Then
            ' Sub-layouts are always drawn as main view, whatever layer is shown here.
            DrawExpandingObjects(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, Layers.MainView, DrawingAreaOffSet, MarginOffSet)


            For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
                Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
                If DimensionObject Is Nothing OrElse ShouldDrawDimensions(Context) Then
                    Dim CurrentContext As New VeltaNoDictionary(Context)
                    CurrentContext.Add(CurrentObject)
                    CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
                End If
            Next
        End If

        ' On the drill-hole layer, the layout instances placed on the main view are drawn as well,
        ' after the drill-hole objects.
        If CurrentLayer Is DrillHolePatternLayer Then
            For Each CurrentObject As VeltaNoGraphicalObject In MainViewLayer.AssociatedGraphicalObjects.List
                Dim CurrentLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentObject, VeltaNoLayoutInstance)

                If Not CurrentLayoutInstance Is Nothing Then
                    Dim CurrentContext As New VeltaNoDictionary(Context)
                    CurrentContext.Add(CurrentLayoutInstance)
                    CurrentLayoutInstance.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
                End If
            Next
        End If

        ' The contour is drawn when DrawContour is set; on the drill-hole layer it is drawn only
        ' if this block is the top-level graphical object. The non-short-circuit And evaluates
        ' both sides every time.
        If DrawContour And (ActiveLayerNumber <> Layers.DrillHolePattern OrElse TopLevelParentGraphicalObject Is Me) Then

            Dim ContourGraphicsPath As New GraphicsPath
            ContourGraphicsPath.AddRectangle(DisplayedArea())

            Dim CurrentContextLocation As Point = GetContextPosition(Context)

            Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
            Dim XScale As Single
            GetScaleFactors(Context, ZoomRatio, XScale, ConsiderScale)
            ' The screen offset is converted back to drawing units by dividing by the zoom: an
            ' offset of (300, 150) at zoom 1.5 becomes (200, 100), rounded into Integers.
            Dim AbsoluteScreenOffset As Integer = DrawingAreaOffSet.X / ZoomRatio
            Dim ordinateScreenOffset As Integer = DrawingAreaOffSet.Y / ZoomRatio
            Dim SourcePositionForPath As New Point(AbsoluteScreenOffset, ordinateScreenOffset)
            GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

            ' Only the X scale comes from the context; the zoom ratio is passed as the second
            ' scale, as in the other draw paths of this block.
            Dim TransFormedPath = GetScaledAndTranslatedPath(ContourGraphicsPath, XScale, ZoomRatio, CurrentContextAngle, CurrentContextLocation, SourcePositionForPath)
            TransFormedPath = GetPathOffSetted(TransFormedPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)

            GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Context), TransFormedPath)

            TransFormedPath.Dispose()


        End If

    End Sub
    ''' <summary>
    ''' Fills the displayed rectangle with BackgroundColor when UseBackgroundColor is on,
    ''' transformed the same way as the contour. It exits quietly when the first context item is not
    ''' a graphical element.
    ''' </summary>
    Public Sub DrawBackGroundColor(Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional MarginOffSet As Point = Nothing)
        If Not UseBackgroundColor Then Exit Sub
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = TryCast(Context.List(0), VeltaNoGraphicalElement)
        If CurrentGraphicalElement Is Nothing Then Exit Sub

        Dim ContourGraphicsPath As New GraphicsPath
        ContourGraphicsPath.AddRectangle(DisplayedArea())

        Dim CurrentContextLocation As Point = GetContextPosition(Context)

        Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim XScale As Single
        GetScaleFactors(Context, ZoomRatio, XScale, ConsiderScale)
        Dim AbsoluteScreenOffset As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim ordinateScreenOffset As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim SourcePositionForPath As New Point(AbsoluteScreenOffset, ordinateScreenOffset)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim TransFormedPath = GetScaledAndTranslatedPath(ContourGraphicsPath, XScale, ZoomRatio, CurrentContextAngle, CurrentContextLocation, SourcePositionForPath)
        TransFormedPath = GetPathOffSetted(TransFormedPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)

        Using CurrentBackgroundColorBrush As SolidBrush = New SolidBrush(BackgroundColor)
            ' The fill uses default smoothing, and anti-aliasing is restored right afterwards,
            ' leaving the Graphics in the mode set earlier in this method.
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.Default
            GraphicalDisplayGraphics.FillPath(CurrentBackgroundColorBrush, TransFormedPath)
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        End Using


        TransFormedPath.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the block as seen through an instance, for the layer given by the context, and skips
    ''' everything for a non-printable block during print output. Main view: background, optional
    ''' clearance, sub-layouts, then the layer objects with dimensions filtered by
    ''' ShouldDrawDimensions. Background: only the background. Drill-hole pattern: the drill
    ''' objects, the main view's layout instances and, only for the outermost layout block in the
    ''' context, the contour.
    ''' </summary>
    Public Overridable Sub DrawFromInstance(Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing, Optional DrawClearance As Boolean = False, Optional DrawBackGround As Boolean = True, Optional DrawDimensions As Boolean = False)

        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        ' The And evaluates both operands; the method exits only when the block is not printable
        ' and the drawing is for print.
        If Not Printable And VeltaNoGlobalStuff.DrawForPrint Then Exit Sub

        Dim ActiveLayerNumber As Integer = GetContextActiveLayer(Context)
        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(ActiveLayerNumber)

        If ActiveLayerNumber <> Layers.DrillHolePattern Then Me.DrawBackGround(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        Select Case ActiveLayerNumber
            Case Layers.MainView
                ' DrawClearance ends by calling Draw on this block, so with clearance display on,
                ' the block's own drawing also runs inside that call before the steps below.
                If Session.DisplayLayoutBlockClearance Then Me.DrawClearance(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

                DrawExpandingObjects(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, Layers.MainView, DrawingAreaOffSet, MarginOffSet)

                For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                    Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
                    Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
                    If DimensionObject Is Nothing OrElse ShouldDrawDimensions(Context) Then
                        Dim CurrentContext As New VeltaNoDictionary(Context)
                        CurrentContext.Add(CurrentObject)
                        CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, SourceScale, SourcePosition, MarginOffSet)

                    End If
                Next
            Case Layers.DrillHolePattern

                For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                    Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
                    Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
                    If DimensionObject Is Nothing OrElse ShouldDrawDimensions(Context) Then
                        Dim CurrentContext As New VeltaNoDictionary(Context)
                        CurrentContext.Add(CurrentObject)
                        ' Drill-hole objects get a source scale of 1 instead of SourceScale.
                        CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, SourcePosition, MarginOffSet)

                    End If
                Next


                ' This is True only when the first layout block found in the context is this
                ' block, meaning no other layout block comes before it in the path.
                Dim EnclosingLayoutInstance As Boolean = False

                For Each CurrentElement As VeltaNoGraphicalObject In Context.List
                    Dim CurrentLayoutBlock As VeltaNoLayoutBlock = TryCast(CurrentElement, VeltaNoLayoutBlock)
                    If Not CurrentLayoutBlock Is Nothing Then
                        If CurrentLayoutBlock Is Me Then EnclosingLayoutInstance = True
                        Exit For
                    End If
                Next
                For Each CurrentObject As VeltaNoGraphicalObject In MainViewLayer.AssociatedGraphicalObjects.List
                    Dim CurrentLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentObject, VeltaNoLayoutInstance)

                    If Not CurrentLayoutInstance Is Nothing Then
                        Dim CurrentContext As New VeltaNoDictionary(Context)
                        CurrentContext.Add(CurrentLayoutInstance)
                        CurrentLayoutInstance.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, SourcePosition, MarginOffSet)
                    End If
                Next

                If EnclosingLayoutInstance Then
                    Dim ContourGraphicsPath As New GraphicsPath
                    ContourGraphicsPath.AddRectangle(DisplayedArea())

                    Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
                    Dim CurrentContextLocation As Point = GetContextPosition(Context)

                    Dim XScale As Single
                    GetScaleFactors(Context, ZoomRatio, XScale, ConsiderScale)
                    Dim AbsoluteScreenOffset As Integer = DrawingAreaOffSet.X / ZoomRatio
                    Dim ordinateScreenOffset As Integer = DrawingAreaOffSet.Y / ZoomRatio
                    Dim SourcePositionForPath As New Point(AbsoluteScreenOffset, ordinateScreenOffset)
                    GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

                    Dim TransFormedPath = GetScaledAndTranslatedPath(ContourGraphicsPath, XScale, ZoomRatio, CurrentContextAngle, CurrentContextLocation, SourcePositionForPath)
                    TransFormedPath = GetPathOffSetted(TransFormedPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)

                    GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Context), TransFormedPath)

                    TransFormedPath.Dispose()


                End If
        End Select

    End Sub
#End Region
#Region "GetExportedObject"
    ''' <summary>
    ''' Export counterpart of DrawFromInstance: it appends exported shapes to AlreadyExportedObjects
    ''' and returns the list. On the main view, a block whose LayoutInstance is stretchable exports
    ''' its contour and only the layout instances on its layer. Otherwise it exports the
    ''' sub-layouts, the layer objects (dimensions only with DrawDimensions) and, with DrawContour,
    ''' the contour. The background is exported first for every layer except the drill-hole pattern.
    ''' </summary>
    Public Overridable Function GetExportedObjectsFromInstance(GraphicalContext As VeltaNoDictionary, AlreadyExportedObjects As List(Of VeltaNoExportedObject), Optional DrawDimensions As Boolean = False) As List(Of VeltaNoExportedObject)
        Dim ActiveLayerNumber As Integer = GetContextActiveLayer(GraphicalContext)
        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(ActiveLayerNumber)

        If ActiveLayerNumber <> Layers.DrillHolePattern Then AlreadyExportedObjects = GetExportedBackGround(GraphicalContext, AlreadyExportedObjects, DrawDimensions)

        Select Case ActiveLayerNumber
            Case Layers.MainView
                If TypeOf LayoutInstance Is VeltaNoStretchableLayoutInstance Then
                    AlreadyExportedObjects = GetExportedContour(GraphicalContext, AlreadyExportedObjects)

                    For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
                        ' Only layout instances on the layer are exported in this branch; every
                        ' other object is skipped.
                        Dim DimensionObject As VeltaNoLayoutInstance = TryCast(CurrentObject, VeltaNoLayoutInstance)
                        If Not DimensionObject Is Nothing Then
                            Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                            CurrentContext.Add(CurrentObject)
                            AlreadyExportedObjects = DimensionObject.GetExportedObjects(CurrentContext, AlreadyExportedObjects)
                        End If
                    Next
                Else
                    AlreadyExportedObjects = GetExportedExpendingObjects(GraphicalContext, AlreadyExportedObjects)
                    For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
                        Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
                        If DimensionObject Is Nothing OrElse DrawDimensions Then
                            Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                            CurrentContext.Add(CurrentObject)
                            AlreadyExportedObjects = CurrentObject.GetExportedObjects(CurrentContext, AlreadyExportedObjects)
                        End If
                    Next
                    If DrawContour Then AlreadyExportedObjects = GetExportedContour(GraphicalContext, AlreadyExportedObjects)
                End If
            Case Layers.DrillHolePattern
                For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                    Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
                    Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
                    If DimensionObject Is Nothing OrElse DrawDimensions Then
                        Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                        CurrentContext.Add(CurrentObject)
                        AlreadyExportedObjects = CurrentObject.GetExportedObjects(CurrentContext, AlreadyExportedObjects)
                    End If
                Next


                Dim EnclosingLayoutInstance As Boolean = False

                For Each CurrentElement As VeltaNoGraphicalObject In GraphicalContext.List
                    Dim CurrentLayoutBlock As VeltaNoLayoutBlock = TryCast(CurrentElement, VeltaNoLayoutBlock)
                    If Not CurrentLayoutBlock Is Nothing Then
                        If CurrentLayoutBlock Is Me Then EnclosingLayoutInstance = True
                        Exit For
                    End If
                Next
                For Each CurrentObject As VeltaNoGraphicalObject In MainViewLayer.AssociatedGraphicalObjects.List
                    Dim CurrentLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentObject, VeltaNoLayoutInstance)

                    If Not CurrentLayoutInstance Is Nothing Then
                        Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                        CurrentContext.Add(CurrentLayoutInstance)
                        AlreadyExportedObjects = CurrentLayoutInstance.GetExportedObjects(CurrentContext, AlreadyExportedObjects)
                    End If
                Next

                If EnclosingLayoutInstance Then AlreadyExportedObjects = GetExportedContour(GraphicalContext, AlreadyExportedObjects)
        End Select


        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' With OpaqueBackground, a wipe-out shape made from the displayed rectangle is added first,
    ''' transformed by the context's scale, angle and position at zoom 1. The background layer
    ''' objects follow from last to first, and dimension objects are included unless DrawDimensions
    ''' is False.
    ''' </summary>
    Public Function GetExportedBackGround(GraphicalContext As VeltaNoDictionary, AlreadyExportedObjects As List(Of VeltaNoExportedObject), Optional DrawDimensions As Boolean = True) As List(Of VeltaNoExportedObject)
        If OpaqueBackground Then
            Dim ConverterPath As GraphicsPath = BackGroundPath.Clone
            Dim CurrentContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)
            Dim CurrentContextLocation As Point = GetContextPosition(GraphicalContext)

            Dim XScale As Single
            GetScaleFactors(GraphicalContext, 1, XScale, True)


            ' Export uses a zoom of 1, so coordinates stay in drawing units.
            Dim TransFormedPath = GetScaledAndTranslatedPath(ConverterPath, XScale, 1, CurrentContextAngle, CurrentContextLocation)
            AlreadyExportedObjects.Add(New VeltaNoExportedWipeOutObject(GetPointListFromGraphicsPath(TransFormedPath)))
            TransFormedPath.Dispose()
        End If

        For ChildrenIndex As Integer = BackgroundViewLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
            Dim CurrentObject As VeltaNoGraphicalObject = BackgroundViewLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
            Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
            If DimensionObject Is Nothing OrElse DrawDimensions Then
                Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                CurrentContext.Add(CurrentObject)
                AlreadyExportedObjects = CurrentObject.GetExportedObjects(CurrentContext, AlreadyExportedObjects)
            End If
        Next
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Exports the displayed rectangle as a polyline with the contour pen's colour and width taken
    ''' at zoom 1, the block's ContourLineStyle and a transparent fill colour.
    ''' </summary>
    Public Function GetExportedContour(GraphicalContext As VeltaNoDictionary, AlreadyExportedObjects As List(Of VeltaNoExportedObject)) As List(Of VeltaNoExportedObject)
        Dim ConverterPath As GraphicsPath = BackGroundPath.Clone
        Dim CurrentContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)
        Dim CurrentContextLocation As Point = GetContextPosition(GraphicalContext)

        Dim XScale As Single
        GetScaleFactors(GraphicalContext, 1, XScale, True)


        Dim TransFormedPath = GetScaledAndTranslatedPath(ConverterPath, XScale, 1, CurrentContextAngle, CurrentContextLocation)
        AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(GetPointListFromGraphicsPath(TransFormedPath), ContourPen(1, Nothing).Color, ContourPen(1, Nothing).Width, ContourLineStyle, True, False, Color.Transparent))

        TransFormedPath.Dispose()

        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Exports each sub-layout through GetExportedObjectsFromInstance and then shifts the points of
    ''' everything it appended. The shift is the running ExpandingOffSet plus the sub-layout's X
    ''' offset turned by the context angle, multiplied by the context scale. Example at angle 0 and
    ''' scale 2: for sub-layouts A (X offset 100, width 500) and B (X offset 50), A is shifted by
    ''' (200, 0). The running offset is then (500, 0), so B's shift is (550, 0) x 2 = (1100, 0).
    ''' </summary>
    Private Function GetExportedExpendingObjects(GraphicalContext As VeltaNoDictionary, AlreadyExportedObjects As List(Of VeltaNoExportedObject)) As List(Of VeltaNoExportedObject)
        Dim CurrentContextLocation As Point = GetContextPosition(GraphicalContext)

        Dim CurrentContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)



        ' Converts degrees to radians; cos and sin split a distance along the block into X and Y
        ' components, so at 90 degrees the sub-layouts line up along Y.
        Dim KoefRad As Double = CurrentContextAngle * System.Math.PI / 180
        Dim cos As Double = System.Math.Cos(KoefRad)
        Dim sin As Double = System.Math.Sin(KoefRad)


        Dim LayoutCount As Integer


        Dim ContextScale As Single = GetContextScale(GraphicalContext)

        ExpandingOffSet = New Point()

        For Each CurrentLayoutSubblock As VeltaNoLayoutBlock In SubLayouts.List
            Dim CurrentLayoutScaledExpandingOffSet As Point = New Point()
            Dim CurrentLayoutUnScaledExpandingOffSet As Point = New Point()


            CurrentLayoutScaledExpandingOffSet.Offset(ExpandingOffSet)


            ' New Point takes Integers, so the Double products are rounded; at 90 degrees cos is a
            ' tiny non-zero Double that rounds to 0.
            CurrentLayoutScaledExpandingOffSet.Offset(New Point(cos * CurrentLayoutSubblock.XOffSet, sin * CurrentLayoutSubblock.XOffSet))


            CurrentLayoutUnScaledExpandingOffSet.X = CurrentLayoutScaledExpandingOffSet.X * ContextScale
            CurrentLayoutUnScaledExpandingOffSet.Y = CurrentLayoutScaledExpandingOffSet.Y * ContextScale


            Dim NewPosition As Point = CurrentContextLocation
            NewPosition.Offset(CurrentLayoutUnScaledExpandingOffSet)

            If Not CurrentLayoutSubblock Is Nothing Then

                ' Everything appended from this index onwards belongs to the current sub-layout,
                ' which is how only its points get moved.
                Dim CurrentObjectIndex As Integer = AlreadyExportedObjects.Count

                Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                CurrentContext.Add(CurrentLayoutSubblock)

                AlreadyExportedObjects = CurrentLayoutSubblock.GetExportedObjectsFromInstance(CurrentContext, AlreadyExportedObjects)

                For CrossRefObjectsIndex As Integer = CurrentObjectIndex To AlreadyExportedObjects.Count - 1
                    Dim CrossRefObject As VeltaNoExportedObject = AlreadyExportedObjects(CrossRefObjectsIndex)
                    For CrossRefPointsIndex As Integer = 0 To CrossRefObject.Points.Count - 1
                        Dim CrossRefPoint As Point = CrossRefObject.Points(CrossRefPointsIndex)
                        CrossRefPoint.Offset(CurrentLayoutUnScaledExpandingOffSet)
                        ' Point is a structure, so the local copy is offset and then written back
                        ' into the list.
                        CrossRefObject.Points(CrossRefPointsIndex) = CrossRefPoint
                    Next
                Next

                ' The running offset advances after every sub-layout except the last, since no
                ' later sub-layout needs it.
                If LayoutCount < SubLayouts.Count - 1 Then
                    UpdatOffSet(CurrentLayoutSubblock, cos, sin)
                Else

                End If

            End If
            LayoutCount = LayoutCount + 1

        Next
        Return AlreadyExportedObjects
    End Function
#End Region

    ''' <summary>
    ''' Draws the background colour (except on the drill-hole layer) and the objects of the
    ''' context's layer that are neither layout instances nor dimension objects;
    ''' DrawUnredundentObjects draws the dimension objects left out here.
    ''' </summary>
    Public Sub DrawRedundancy(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, Optional DrawingAreaOffSet As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(GetContextActiveLayer(Context))

        If CurrentLayer IsNot DrillHolePatternLayer Then DrawBackGroundColor(Context, GraphicalDisplayGraphics, ZoomRatio, DrawingAreaOffSet, True, MarginOffSet)

        For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
            Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
            Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentObject, VeltaNoLayoutInstance)
            Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)

            If LayoutInstance Is Nothing AndAlso DimensionObject Is Nothing Then
                Dim CurrentContext As New VeltaNoDictionary(Context)
                CurrentContext.Add(CurrentObject)
                CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, True, False, False, 1, Nothing, MarginOffSet)

            End If
        Next

    End Sub
    ''' <summary>
    ''' Draws only the dimension objects of the context's layer, and only when ShouldDrawDimensions
    ''' allows them.
    ''' </summary>
    Public Sub DrawUnredundentObjects(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, Optional DrawingAreaOffSet As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        If Not ShouldDrawDimensions(Context) Then Exit Sub
        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(GetContextActiveLayer(Context))



        For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
            Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
            Dim DimensionObject As VeltaNoDimensionObject = TryCast(CurrentObject, VeltaNoDimensionObject)
            If Not DimensionObject Is Nothing Then
                Dim CurrentContext As New VeltaNoDictionary(Context)
                CurrentContext.Add(CurrentObject)

                CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, True, False, False, 1, Nothing, MarginOffSet)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Dimensions are shown only when every layout block and every layout representation along the
    ''' context has ShowDimensions on; the first one with it off returns False. A Nothing context
    ''' returns False, an empty one returns True, and other element types are ignored.
    ''' </summary>
    Private Function ShouldDrawDimensions(ByVal Context As VeltaNoDictionary) As Boolean
        If Context Is Nothing Then Return False
        For Each CurrentElement As VeltaNoGraphicalObject In Context.List
            Dim CurrentLayoutBlock As VeltaNoLayoutBlock = TryCast(CurrentElement, VeltaNoLayoutBlock)

            Dim CurrentLayoutRepresentation As VeltaNoLayoutRepresentation = TryCast(CurrentElement, VeltaNoLayoutRepresentation)

            Select Case True
                Case Not CurrentLayoutBlock Is Nothing
                    If Not CurrentLayoutBlock.ShowDimensions Then Return False
                Case Not CurrentLayoutRepresentation Is Nothing
                    If Not CurrentLayoutRepresentation.ShowDimensions Then Return False
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' Draws each sub-layout through DrawFromInstance at a screen offset built like the export
    ''' offset, but also multiplied by the zoom and added to DrawingAreaOffSet. Example at angle 0,
    ''' scale 1 and zoom 0.5: sub-layouts A (X offset 100, width 500) and B (X offset 50) start 50
    ''' and 275 pixels to the right of the drawing offset. Each is drawn as main view with no angle,
    ''' scale 1, no clearance, a background and no dimensions.
    ''' </summary>
    Public Sub DrawExpandingObjects(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, Optional DrawingAreaOffSet As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim KoefRad As Double = CurrentContextAngle * System.Math.PI / 180
        Dim cos As Double = System.Math.Cos(KoefRad)
        Dim sin As Double = System.Math.Sin(KoefRad)


        Dim LayoutCount As Integer


        Dim ContextScale As Single = GetContextScale(Context)

        ExpandingOffSet = New Point()


        ' The query runs here first if there is no result yet; SubLayouts would also try it.
        If QueryResult Is Nothing Then SetQuery()
        For Each CurrentLayoutSubblock As VeltaNoLayoutBlock In SubLayouts.List
            Dim CurrentLayoutScaledExpandingOffSet As Point = New Point()
            Dim CurrentLayoutUnScaledExpandingOffSet As Point = New Point()


            CurrentLayoutScaledExpandingOffSet.Offset(ExpandingOffSet)


            CurrentLayoutScaledExpandingOffSet.Offset(New Point(cos * CurrentLayoutSubblock.XOffSet, sin * CurrentLayoutSubblock.XOffSet))


            CurrentLayoutUnScaledExpandingOffSet.X = CurrentLayoutScaledExpandingOffSet.X * ContextScale * ZoomRatio
            CurrentLayoutUnScaledExpandingOffSet.Y = CurrentLayoutScaledExpandingOffSet.Y * ContextScale * ZoomRatio


            Dim NewPosition As Point = DrawingAreaOffSet
            NewPosition.Offset(CurrentLayoutUnScaledExpandingOffSet)
            If Not CurrentLayoutSubblock Is Nothing Then

                Dim CurrentContext As New VeltaNoDictionary(Context)
                CurrentContext.Add(CurrentLayoutSubblock)
                ' Each sub-layout receives the computed screen offset as its drawing offset and a
                ' new context that ends with it.
                CurrentLayoutSubblock.DrawFromInstance(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, Layers.MainView, NewPosition, True, 0, 1, Nothing, MarginOffSet, False, True, False)
                If LayoutCount < SubLayouts.Count - 1 Then
                    UpdatOffSet(CurrentLayoutSubblock, cos, sin)
                Else

                End If

            End If
            LayoutCount = LayoutCount + 1

        Next

    End Sub

#Region "Query evaluation"
    ''' <summary>
    ''' Replaces the current query result. The old result is removed, and a new blank result owned
    ''' by this block is filled by ExecuteQuery using ExpensionQuery. Without a parent work object,
    ''' QueryResult stays Nothing. Any exception is swallowed, leaving whatever result had been
    ''' assigned before it.
    ''' </summary>
    Public Sub SetQuery()
        Try
            If Not QueryResult Is Nothing Then
                QueryResult.Remove()
                _QueryResult = Nothing
            End If

            If ParentWorkObject Is Nothing Then Exit Sub
            If Not ExpensionQuery Is Nothing Then
                _QueryResult = VeltaNoQueryResult.GetBlankQueryResult
                QueryResult.Owner = Me
                _QueryResult = ExecuteQuery(ExpensionQuery, QueryResult)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Adds the sub-layout's displayed width, turned by the angle, to the running offset; at angle
    ''' 0, a 500-wide sub-layout moves it by (500, 0).
    ''' </summary>
    Private Sub UpdatOffSet(ByVal CurrentSubLayoutBlock As VeltaNoLayoutBlock, ByVal CosAngle As Double, ByVal SinAngle As Double)
        Dim UpdatedExpandingOffSet As Point = ExpandingOffSet
        UpdatedExpandingOffSet.Offset(New Point(CosAngle * CurrentSubLayoutBlock.DisplayedArea.Width, SinAngle * CurrentSubLayoutBlock.DisplayedArea.Width))
        ExpandingOffSet = UpdatedExpandingOffSet
    End Sub
    ''' <summary>
    ''' This flag guards _CashedDisplayedArea, and both reset methods clear it.
    ''' </summary>
    Private _DisplayedAreaCashed As Boolean = False
    Private _CashedDisplayedArea As Rectangle
    ''' <summary>
    ''' Computes the cached area once per reset: GetDisplayedArea, with the running offset's X and Y
    ''' and the given sub-layout's width added to its width. Example: an area 4000 wide, an offset
    ''' of (500, 0) and a 300-wide sub-layout give 4800.
    ''' </summary>
    Private Sub UpdateDisplayedArea(ByVal CurrentSubLayoutBlock As VeltaNoLayoutBlock)
        If Not _DisplayedAreaCashed Then
            _CashedDisplayedArea = New Rectangle
            _CashedDisplayedArea = GetDisplayedArea()
            _CashedDisplayedArea.Width += ExpandingOffSet.X + ExpandingOffSet.Y + CurrentSubLayoutBlock.DisplayedArea.Width
            _DisplayedAreaCashed = True
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Draws the background when DrawBackGround is True, then only the layout instances on the
    ''' context's layer, from last to first; other objects on the layer are not drawn here.
    ''' </summary>
    Public Overridable Sub DrawSubInstanced(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing, Optional DrawClearance As Boolean = False, Optional DrawBackGround As Boolean = True)
        Dim ActiveLayerNumber As Integer = GetContextActiveLayer(Context)
        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(ActiveLayerNumber)


        If DrawBackGround Then Me.DrawBackGround(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
            Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
            Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentObject, VeltaNoLayoutInstance)
            If Not LayoutInstance Is Nothing Then
                Dim CurrentContext As New VeltaNoDictionary(Context)
                CurrentContext.Add(CurrentObject)
                LayoutInstance.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, SourcePosition, MarginOffSet)


            End If
        Next

    End Sub
    ''' <summary>
    ''' Draws the background in two steps. With OpaqueBackground, the displayed rectangle is filled
    ''' first, using BackgroundColor if UseBackgroundColor is on and the view's BackColor otherwise.
    ''' Every background-layer object is then drawn from last to first, on top of the fill. Nothing
    ''' is drawn while the block is hidden or still being created.
    ''' </summary>
    Private Sub DrawBackGround(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        If Not [Displayed] Then Exit Sub
        If InCreation Then Exit Sub


        If OpaqueBackground Then

            'Professinal stuff to draw the section. This can be improvedfurther, for instance with grid and so
            GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim ContourGraphicsPath As GraphicsPath = BackGroundPath.Clone

            Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
            Dim CurrentContextLocation As Point = GetContextPosition(Context)

            Dim XScale As Single
            GetScaleFactors(Context, ZoomRatio, XScale, ConsiderScale)

            Dim AbsoluteScreenOffset As Integer = DrawingAreaOffSet.X / ZoomRatio
            Dim ordinateScreenOffset As Integer = DrawingAreaOffSet.Y / ZoomRatio
            Dim SourcePositionForPath As New Point(AbsoluteScreenOffset, ordinateScreenOffset)

            GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim TransFormedPath As GraphicsPath = GetScaledAndTranslatedPath(ContourGraphicsPath, XScale, ZoomRatio, CurrentContextAngle, CurrentContextLocation, SourcePositionForPath)
            TransFormedPath = GetPathOffSetted(TransFormedPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)

            Dim CurrentBackgroundColor As Color
            If UseBackgroundColor Then CurrentBackgroundColor = BackgroundColor Else CurrentBackgroundColor = BackColor
            Using FileBackgroundBrush As New SolidBrush(CurrentBackgroundColor)
                GraphicalDisplayGraphics.FillPath(FileBackgroundBrush, TransFormedPath)
            End Using

            TransFormedPath.Dispose()

        End If

        For ChildrenIndex As Integer = BackgroundViewLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
            Dim CurrentObject As VeltaNoGraphicalObject = BackgroundViewLayer.AssociatedGraphicalObjects.List(ChildrenIndex)
            Dim CurrentContext As New VeltaNoDictionary(Context)
            CurrentContext.Add(CurrentObject)
            CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, False, SourceScale, SourcePosition, MarginOffSet)
        Next


    End Sub
    ''' <summary>
    ''' Fills the clearance rectangle with the shared clearance brush, transformed like the other
    ''' paths, then draws the whole block over it with Draw so the content stays visible on top of
    ''' the fill. It is skipped when the block is hidden, when it is not printable during print
    ''' output, or while it is being created.
    ''' </summary>
    Private Sub DrawClearance(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        If Not [Displayed] Then Exit Sub
        If Not Printable And VeltaNoGlobalStuff.DrawForPrint Then Exit Sub
        If InCreation Then Exit Sub
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias


        Dim ContourGraphicsPath As GraphicsPath = ClearancePath.Clone


        Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim CurrentContextLocation As Point = GetContextPosition(Context)

        Dim XScale As Single
        GetScaleFactors(Context, ZoomRatio, XScale, ConsiderScale)


        Dim AbsoluteScreenOffset As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim ordinateScreenOffset As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim SourcePositionForPath As New Point(AbsoluteScreenOffset, ordinateScreenOffset)

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim TransFormedPath As GraphicsPath = GetScaledAndTranslatedPath(ContourGraphicsPath, XScale, ZoomRatio, CurrentContextAngle, CurrentContextLocation, SourcePositionForPath)
        TransFormedPath = GetPathOffSetted(TransFormedPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)
        GraphicalDisplayGraphics.FillPath(ClearanceBrush, TransFormedPath)
        TransFormedPath.Dispose()

        Me.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, False, SourceScale, SourcePosition, MarginOffSet)

    End Sub

    ''' <summary>
    ''' After the base adds the child (always without a graphical context), a graphical child is
    ''' moved with the first child as reference and linked by "LaysOn" to a layer. That layer is the
    ''' one named by GraphicalContext if one is given, otherwise the stored ActiveLayer, which never
    ''' returns Undefined and so is always a position from 0 to 2.
    ''' </summary>
    Public Overrides Sub AddAsChild(Child As VeltaNoObject, Optional MustRaiseChildrenChange As Boolean = True, Optional OriginalParent As VeltaNoObject = Nothing, Optional GraphicalContext As VeltaNoDictionary = Nothing)
        MyBase.AddAsChild(Child, MustRaiseChildrenChange, OriginalParent, Nothing)
        If TypeOf Child Is VeltaNoGraphicalObject Then


            If TypeOf Child Is VeltaNoGraphicalObject Then MoveChild(Child, Children.List(0), True)

            Dim ActiveLayerNumber As Integer
            If Not GraphicalContext Is Nothing Then

                ActiveLayerNumber = GetContextActiveLayer(GraphicalContext)
            Else
                ActiveLayerNumber = ActiveLayer
            End If
            Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(ActiveLayerNumber)
            Child.LinkWith(CurrentLayer, "LaysOn")
        End If

    End Sub

    ''' <summary>
    ''' Applies the same layer placement to cloned objects; here MoveChild receives False where
    ''' AddAsChild passes True, and the base call does get the graphical context.
    ''' </summary>
    Public Overrides Sub AddClonedObjectAsChild(ClonedObject As VeltaNoObject, Optional ObjectToReplace As VeltaNoObject = Nothing, Optional GraphicalContext As VeltaNoDictionary = Nothing, Optional SkipConfSetting As Boolean = False)


        MyBase.AddClonedObjectAsChild(ClonedObject, ObjectToReplace, GraphicalContext, SkipConfSetting)

        If TypeOf ClonedObject Is VeltaNoGraphicalObject Then

            Dim ClonedGraphicalObject As VeltaNoGraphicalObject = TryCast(ClonedObject, VeltaNoGraphicalObject)


            If Not ClonedGraphicalObject Is Nothing Then MoveChild(ClonedGraphicalObject, Children.List(0), False)

            Dim ActiveLayerNumber As Integer
            If Not GraphicalContext Is Nothing Then

                ActiveLayerNumber = GetContextActiveLayer(GraphicalContext)
            Else
                ActiveLayerNumber = ActiveLayer
            End If
            Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(ActiveLayerNumber)
            ClonedObject.LinkWith(CurrentLayer, "LaysOn")
        End If

    End Sub

#Region "Query Result evaluation"
    ''' <summary>
    ''' Answers this block's own query keywords, matched in upper case: elements to lay out,
    ''' external elements, the parent work object, sub-layouts, rails and wire ducts. Each keyword
    ''' fills QueryResult.ResultList; any other keyword goes to the base class, whose result is
    ''' passed back.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETELEMENTSTOLAYOUT"
                QueryResult.ResultList = GetElementsToLayout()
            Case "GETEXTERNALELEMENTS"
                QueryResult.ResultList = GetExtrernalElements()
            Case "WORKOBJECT", "GetParentWorkObject".ToUpper
                QueryResult.ResultList = GetParentWorkObject()
            Case "SHOWSUBLAYOUTS", "GetSubLayouts".ToUpper
                QueryResult.ResultList = GetSubLayouts()
            Case "GetRails".ToUpper
                QueryResult.ResultList = GetRails()
            Case "GetWireDucts".ToUpper
                QueryResult.ResultList = GetWireDucts()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Returns the rails that are direct work-object children of the parent location; the list is
    ''' empty when the block is not under a location.
    ''' </summary>
    Private Function GetRails() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        If Not ParentLocation Is Nothing Then
            For Each CurrentChild As VeltaNoWorkObject In ParentLocation.ChildrenWorkObjects.List
                Dim CurrentRail As VeltaNoRail = TryCast(CurrentChild, VeltaNoRail)

                If Not CurrentRail Is Nothing Then
                    ResultList.Add(CurrentRail)
                End If
            Next
        End If
        Return ResultList
    End Function
    ''' <summary>
    ''' Returns the wire ducts that are direct work-object children of the parent location; the list
    ''' is empty when the block is not under a location.
    ''' </summary>
    Private Function GetWireDucts() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        If Not ParentLocation Is Nothing Then
            For Each CurrentChild As VeltaNoWorkObject In ParentLocation.ChildrenWorkObjects.List
                Dim CurrentWireDuct As VeltaNoWireDuct = TryCast(CurrentChild, VeltaNoWireDuct)

                If Not CurrentWireDuct Is Nothing Then
                    ResultList.Add(CurrentWireDuct)
                End If
            Next
        End If
        Return ResultList
    End Function
    ''' <summary>
    ''' Copies the parent work object's SubElementsToLayout; this is what the SHOWSUBLAYOUTS keyword
    ''' returns.
    ''' </summary>
    Private Function GetSubLayouts() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        If Not ParentWorkObject Is Nothing Then
            For Each CurrentLayoutElement As VeltaNoObject In ParentWorkObject.SubElementsToLayout.List
                ResultList.Add(CurrentLayoutElement)
            Next
        End If
        Return ResultList
    End Function
    ''' <summary>
    ''' Returns a one-item list with the parent work object, or an empty list when there is none.
    ''' </summary>
    Private Function GetParentWorkObject() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        If Not ParentWorkObject Is Nothing Then
            ResultList.Add(ParentWorkObject)
        End If
        Return ResultList
    End Function
    ''' <summary>
    ''' Returns the elements to lay out for this block, ordered by displayed label through
    ''' VeltaNoSortedDictionary. An exception while collecting, for example when there is no parent
    ''' work object, is swallowed and yields an empty list.
    ''' </summary>
    Private Function GetElementsToLayout() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        Try
            Dim ListInHierarchy As New VeltaNoSortedDictionary
            For Each CurrentLayoutElement As VeltaNoWorkObject In ParentWorkObject.ElementsToLayout(Me).List
                ListInHierarchy.Add(CurrentLayoutElement.DisplayedLabel, CurrentLayoutElement)
            Next

            For Each CurrentLayoutElement As VeltaNoObject In ListInHierarchy.List
                ResultList.Add(CurrentLayoutElement)
            Next
        Catch ex As Exception

        End Try

        Return ResultList
    End Function
    ''' <summary>
    ''' Gathers the layouts of parts outside this block's top-most location, sorted by label within
    ''' each part. Virtual parts fall into an empty case and add nothing, and parts without layouts
    ''' are skipped.
    ''' </summary>
    Private Function GetExtrernalElements() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        Dim AlreadyAdded As New VeltaNoDictionary
        For Each CurrentPart As VeltaNoWorkObject In RootWorkObject.GetPartsList

            Select Case True
                Case CurrentPart.VirtualPart
                Case CurrentPart.ChildrenLayouts.Count = 0
                    Continue For
                ' Parts in the same top-most location as this block are not external. A block
                ' with no location (LocatedIn) has every located part external.
                Case Not CurrentPart.LocatedIn Is Nothing AndAlso Not LocatedIn Is Nothing AndAlso LocatedIn.TopMostLocation Is CurrentPart.LocatedIn.TopMostLocation
                    Continue For
                Case Else
                    Dim ListInHierarchy As New VeltaNoSortedDictionary
                    For Each CurrentLayout As VeltaNoLayoutBlock In CurrentPart.ChildrenLayouts.List
                        ListInHierarchy.Add(CurrentLayout.DisplayedLabel, CurrentLayout)
                    Next

                    For Each CurrentLayoutElement As VeltaNoObject In ListInHierarchy.List
                        ResultList.Add(CurrentLayoutElement)
                    Next

            End Select
        Next


        Return ResultList
    End Function
#End Region
    ''' <summary>
    ''' Draws the selected block shifted by MouseDelta. First come the non-text background objects
    ''' (unless the stored active layer is the drill-hole pattern). Then, for any layer except the
    ''' background, come the clearance, the sub-layouts and every object of the requested layer,
    ''' without dimension filtering. Last, the contour is drawn twice, first with the solid and then
    ''' with the dashed selection pen. Layer is used directly as the position in ChildrenLayers.
    ''' </summary>
    Public Overridable Sub DrawSelectedFromInstance(Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, ByVal ForActiveView As Boolean, Optional MouseDelta As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing, Optional DrawClearance As Boolean = False, Optional ByVal ReDrawSubObjects As Boolean = True)
        If Not [Displayed] Then Exit Sub
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        Dim CurrentLayer As VeltaNoLayoutBlockLayer = ChildrenLayers.List(Layer)

        ' This test uses the block's stored ActiveLayer, while the code below uses the Layer
        ' argument, so the two can refer to different layers.
        If ActiveLayer <> Layers.DrillHolePattern Then
            For Each CurrentObject As VeltaNoGraphicalObject In BackgroundViewLayer.AssociatedGraphicalObjects.List
                Dim CurrentTextObject As VeltaNoTextObject = TryCast(CurrentObject, VeltaNoTextObject)
                If CurrentTextObject Is Nothing Then
                    Dim CurrentContext As New VeltaNoDictionary(Context)
                    CurrentContext.Add(CurrentObject)
                    CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, MouseDelta, ConsiderScale, False, False, 1, Nothing, MarginOffSet)
                End If
            Next


        End If


        Select Case Layer
            Case Layers.BackGround
            Case Else
                If Session.DisplayLayoutBlockClearance Then Me.DrawClearance(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, MouseDelta, ConsiderScale, False, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
                DrawExpandingObjects(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, Layers.MainView, MouseDelta, MarginOffSet)

                For ChildrenIndex As Integer = CurrentLayer.AssociatedGraphicalObjects.Count - 1 To 0 Step -1
                    Dim CurrentObject As VeltaNoGraphicalObject = CurrentLayer.AssociatedGraphicalObjects.List(ChildrenIndex)

                    Dim CurrentContext As New VeltaNoDictionary(Context)
                    CurrentContext.Add(CurrentObject)

                    CurrentObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, MouseDelta, ConsiderScale, False, False, 1, Nothing, MarginOffSet)

                Next
        End Select

        Dim ContourGraphicsPath As GraphicsPath = ContourPath.Clone

        Dim CurrentContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim CurrentContextLocation As Point = GetContextPosition(Context)

        Dim XScale As Single
        GetScaleFactors(Context, ZoomRatio, XScale, ConsiderScale)


        ' MouseDelta plays the role of the drawing offset and is converted to drawing units the
        ' same way; a 30-pixel drag at zoom 2 becomes 15 units.
        Dim AbsoluteScreenOffset As Integer = MouseDelta.X / ZoomRatio
        Dim ordinateScreenOffset As Integer = MouseDelta.Y / ZoomRatio
        Dim SourcePositionForPath As New Point(AbsoluteScreenOffset, ordinateScreenOffset)

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim TransFormedPath As GraphicsPath = GetScaledAndTranslatedPath(ContourGraphicsPath, XScale, ZoomRatio, CurrentContextAngle, CurrentContextLocation, SourcePositionForPath)
        TransFormedPath = GetPathOffSetted(TransFormedPath, ZoomRatio * CurrentGraphicalElement.Scale, MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(DirectSelectionSolidPen(BackColor), TransFormedPath)
        GraphicalDisplayGraphics.DrawPath(DirectSelectionDashPen(BackColor), TransFormedPath)
        TransFormedPath.Dispose()
    End Sub
#Region "Menu and ribbon definition"

    ''' <summary>
    ''' Adds, or finds, the "Layout tools" tab and its "Layout block functions" section on top of
    ''' the base template; this method puts no items into the section.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        'Add the default properties available to this object
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim LayoutToolsTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Layout tools")

        Dim LayoutBlockFunctionsTabSection As VeltaNoRibbonTabSection = LayoutToolsTab.GetOrCreateSection("Layout block functions", "")

        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' Delegates navigation to the parent work object; a block without one does nothing.
    ''' </summary>
    Public Overrides Sub Navigate(Optional SourceBlock As VeltaNoGraphicalElement = Nothing)
        If Not ParentWorkObject Is Nothing Then ParentWorkObject.Navigate()
    End Sub

    ''' <summary>
    ''' Copies ShowDimensions into the ribbon item's status.
    ''' </summary>
    Public Sub SetShowDimensionItemStatus(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case True
            Case ShowDimensions
                RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else
                RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

    ''' <summary>
    ''' Routes the three layer buttons, the dimensions toggle and the contour toggle to this block;
    ''' all other calls go to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstActivateBackgroundLayerFromRibbonItem, cstActivateMainviewLayerFromRibbonItem, cstActivateDrillHolePatternLayerFromRibbonItem
                SetActiveLayerByRibbonItem(RibbonItem)
            Case cstShowDimensions
                ShowOrHideDimensions(RibbonItem)
            Case cstDrawLayoutContour
                DrawOrHideLayoutContour()
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select

    End Sub
    ''' <summary>
    ''' Flips the inherited DrawContour flag.
    ''' </summary>
    Private Sub DrawOrHideLayoutContour()
        DrawContour = Not DrawContour
    End Sub
    ''' <summary>
    ''' An Active item shows dimensions; any other status hides them.
    ''' </summary>
    Private Sub ShowOrHideDimensions(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                ShowDimensions = True
            Case Else
                ShowDimensions = False
        End Select
    End Sub
    ''' <summary>
    ''' A click on an inactive item only turns it Active and leaves the layer unchanged; the layer
    ''' changes only when the item is already Active. The item is matched by reference against the
    ''' stored ribbon items, and any other item selects the main view.
    ''' </summary>
    Private Sub SetActiveLayerByRibbonItem(ByVal RibbonItem As VeltaNoRibbonItem)
        If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive Then
            RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Exit Sub
        End If
        Select Case True
            Case RibbonItem Is BackgroundViewRibbonItem
                ActiveLayer = Layers.BackGround
            Case RibbonItem Is DrillHolePatternViewRibbonItem
                ActiveLayer = Layers.DrillHolePattern
            Case Else
                ActiveLayer = Layers.MainView
        End Select
    End Sub
    ''' <summary>
    ''' Deletes the block together with what depends on it. After an optional confirmation, the
    ''' instance showing the block, its layout representations and the instances of its child
    ''' layouts are deleted without their own prompts, and then the base class deletes the block. A
    ''' viewer status above -1 for this class's delete call stops the deletion. The prompt appears
    ''' only with an active UI, a confirmation request and no cut operation, and any answer other
    ''' than "Yes" cancels.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ConfirmationMessage As Boolean = True, Optional OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        If Session.GetViewerStatusForFunctionCall("DeleteObject:" & Me.Class.Name, True) > -1 Then Exit Sub
        If Not Session.ActiveUI Is Nothing And ConfirmationMessage And Not DeleteFromCutOperation Then
            Session.Prompts.Variables.Clear()
            ' The block's short label fills the ElementID variable of the confirmation message.
            Session.Prompts.Variables.Add("ElementID", Me.DisplayedLabel(False))
            If Not Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoLayoutBlock_DeleteObject")) = "Yes" Then Exit Sub
        End If


        If Not LayoutInstance Is Nothing Then LayoutInstance.DeleteObject(RaiseRefresh, False, True, False)


        For Each CurrentLayoutRepresentation As VeltaNoLayoutRepresentation In LayoutRepresentations.List
            CurrentLayoutRepresentation.DeleteObject(RaiseRefresh, False, True, False)
        Next


        For Each CurrentLayoutBlock As VeltaNoLayoutBlock In ChildrenLayouts.List
            If Not CurrentLayoutBlock.LayoutInstance Is Nothing Then CurrentLayoutBlock.LayoutInstance.DeleteObject(RaiseRefresh, False, False, False)
        Next

        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)
    End Sub


    ''' <summary>
    ''' Sets all layer buttons to Inactive, then sets the one for ActiveLayer to Active. Nothing
    ''' happens until the main view item is registered; the background item may be missing and is
    ''' then skipped.
    ''' </summary>
    Public Sub SetLayoutViewItemsStatus()
        If MainViewRibbonItem Is Nothing Then Exit Sub

        If Not BackgroundViewRibbonItem Is Nothing Then BackgroundViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        MainViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        DrillHolePatternViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive

        Select Case ActiveLayer
            Case Layers.BackGround
                If Not BackgroundViewRibbonItem Is Nothing Then BackgroundViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Layers.DrillHolePattern
                DrillHolePatternViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else
                MainViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
        End Select
    End Sub

#End Region
    ''' <summary>
    ''' Moves every graphical child by the negative of the offset change, so children keep their
    ''' place relative to the block's rectangle, which moves by the same amount. Example: an X
    ''' offset going from 100 to 150 moves the left edge from -100 to -150 and each child's stored X
    ''' by -50. The change is measured against the value saved at the last cache reload; if the
    ''' offset has reloaded more than once since it was written, both values match and nothing
    ''' moves.
    ''' </summary>
    Private Sub UpdateBlockContentAfterOffsetChange()
        Dim XOffsetVariation As Integer = XOffSet - _CashedPreviousXOffSet
        Dim YOffsetVariation As Integer = YOffSet - _CashedPreviousYOffSet

        For Each CurrentChild As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            CurrentChild.StoredPosition = New Point(CurrentChild.StoredPosition.X - XOffsetVariation, CurrentChild.StoredPosition.Y - YOffsetVariation)
        Next
    End Sub

    ''' <summary>
    ''' Jusitfy the holdier justifaction
    ''' </summary>
    ''' <param name="ChildInstance"></param>
    ''' <remarks></remarks>
    Public Sub JustifyChildInstance(ByVal ChildInstance As VeltaNoLayoutInstance)
        ' Only blocks under a rail justify children; other justifications leave the child where it
        ' is. Left: X becomes the nearest right border left of the child plus the template's X
        ' offset, so borders at 300 and 700, a child at 900 and an offset of 50 give 750. Right: X
        ' becomes the nearest left border right of the child, minus the part of the child's width
        ' to the right of its reference point. A border at 1200, a width of 200 and an offset of
        ' 50 give 1050.
        If ParentRail Is Nothing Then Exit Sub

        Select Case ParentRail.Justification
            Case VeltaNoRail.RailJustifications.Left
                ChildInstance.StoredPosition = New Point(GetClosestLeftPosition(ChildInstance.StoredPosition.X) + ChildInstance.InstanceOf.XOffSet(), ChildInstance.StoredPosition.Y)
            Case VeltaNoRail.RailJustifications.Right
                ChildInstance.StoredPosition = New Point(GetClosestRightPosition(ChildInstance.StoredPosition.X) - (ChildInstance.DisplayedArea.Width - ChildInstance.InstanceOf.XOffSet()), ChildInstance.StoredPosition.Y)
        End Select
    End Sub

    ''' <summary>
    ''' Returns 0, the block's left edge, when there is exactly one instance; otherwise returns the
    ''' largest right border strictly between 0 and ReferencePosition, or 0 if there is none.
    ''' </summary>
    Private Function GetClosestLeftPosition(ByVal ReferencePosition As Integer) As Integer
        If ChildrenLayoutInstances.Count = 1 Then Return 0
        Dim ClosestPosition As Integer = 0
        For Each CurrentChild As VeltaNoLayoutInstance In ChildrenLayoutInstances.List
            Dim CurrentRightPosition As Integer = CurrentChild.GetFarthestBorder(VeltaNoLayoutInstance.BorderDirections.Right)
            If CurrentRightPosition < ReferencePosition AndAlso CurrentRightPosition > ClosestPosition Then ClosestPosition = CurrentRightPosition
        Next
        Return ClosestPosition
    End Function

    ''' <summary>
    ''' Returns Width when there are no instances; otherwise returns the smallest left border
    ''' strictly between ReferencePosition and Width, or Width if there is none.
    ''' </summary>
    Private Function GetClosestRightPosition(ByVal ReferencePosition As Integer) As Integer
        If ChildrenLayoutInstances.Count = 0 Then Return Width
        Dim ClosestPosition As Integer = Width
        For Each CurrentChild As VeltaNoLayoutInstance In ChildrenLayoutInstances.List
            Dim CurrentLeftPosition As Integer = CurrentChild.GetFarthestBorder(VeltaNoLayoutInstance.BorderDirections.Left)
            If CurrentLeftPosition > ReferencePosition AndAlso CurrentLeftPosition < ClosestPosition Then ClosestPosition = CurrentLeftPosition
        Next
        Return ClosestPosition
    End Function

    ''' <summary>
    ''' Each pasted layout instance gets EnsureProperLocatedInValue called; a Nothing or empty paste
    ''' result is returned as it is.
    ''' </summary>
    Public Overrides Function Paste(Optional WithOptions As Boolean = False, Optional InternalCopy As Boolean = False, Optional RaiseRefresh As Boolean = True, Optional GraphicalContext As VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        Dim PastedObjects As List(Of VeltaNoObject) = MyBase.Paste(WithOptions, InternalCopy, RaiseRefresh, GraphicalContext)
        If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Return PastedObjects
        For Each CurrentPastedObject As VeltaNoObject In PastedObjects
            Dim PastedLayoutInstance As VeltaNoLayoutInstance = TryCast(CurrentPastedObject, VeltaNoLayoutInstance)
            If Not PastedLayoutInstance Is Nothing Then PastedLayoutInstance.EnsureProperLocatedInValue()
        Next
        Return PastedObjects
    End Function

    ''' <summary>
    ''' Overridden with an empty body so the inherited template text creation does nothing here;
    ''' InitialiseLayoutBlock calls CreateTextObjectsFromTemplatesForLayout instead.
    ''' </summary>
    Protected Overrides Sub CreateTextObjectsFromTemplates()

    End Sub
    ''' <summary>
    ''' Creates a text object from each of the class's text templates marked AddAtCreation, unless
    ''' SkipTextCreationFromTemplate is set; the returned object is not kept here.
    ''' </summary>
    Private Sub CreateTextObjectsFromTemplatesForLayout()
        If SkipTextCreationFromTemplate Then Exit Sub
        For Each CurrentTextTemplateEntry As KeyValuePair(Of String, VeltaNoTextTemplate) In Me.Class.AllTextTemplates
            Dim CurrentTextTemplate As VeltaNoTextTemplate = CurrentTextTemplateEntry.Value

            If CurrentTextTemplate.AddAtCreation Then
                Dim NewTextObject As VeltaNoTextObject = CurrentTextTemplate.GetTextObject(Me)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sizes the block to the bounding box of its layout instances: width is the rightmost right
    ''' border minus the leftmost left border, and height is the topmost border minus the lowest.
    ''' Example: left borders of 100 and -50 and right borders of 400 and 300 give a width of 450.
    ''' The offsets are not changed, so the rectangle still starts at -XOffSet. With no instances,
    ''' all borders stay 0 and both dimensions become 0. The contour is switched on.
    ''' </summary>
    Public Sub SetDimensionsBasedOnContent()
        Dim LeftMostBorder As Integer
        Dim LeftMostBorderSet As Boolean = False
        Dim RightMostMostBorder As Integer
        Dim RightMostMostBorderSet As Boolean = False

        Dim DownMostBorder As Integer
        Dim DownMostBorderSet As Boolean = False
        Dim UpMostMostBorder As Integer
        Dim UpMostMostBorderSet As Boolean = False


        For Each CurrentLayoutInstance As VeltaNoLayoutInstance In ChildrenLayoutInstances.List
            Dim CurrentLeftMostBorder As Integer = CurrentLayoutInstance.GetFarthestBorder(VeltaNoLayoutInstance.BorderDirections.Left)
            ' The Set flags let the first instance seed each extreme, so negative borders are
            ' handled without an artificial starting value.
            If Not LeftMostBorderSet Then
                LeftMostBorder = CurrentLeftMostBorder
                LeftMostBorderSet = True
            Else
                If LeftMostBorder > CurrentLeftMostBorder Then LeftMostBorder = CurrentLeftMostBorder
            End If

            Dim CurrentRightMostBorder As Integer = CurrentLayoutInstance.GetFarthestBorder(VeltaNoLayoutInstance.BorderDirections.Right)
            If Not RightMostMostBorderSet Then
                RightMostMostBorder = CurrentRightMostBorder
                RightMostMostBorderSet = True
            Else
                If RightMostMostBorder < CurrentRightMostBorder Then RightMostMostBorder = CurrentRightMostBorder
            End If

            Dim CurrentDownMostBorder As Integer = CurrentLayoutInstance.GetFarthestBorder(VeltaNoLayoutInstance.BorderDirections.Down)
            If Not DownMostBorderSet Then
                DownMostBorder = CurrentDownMostBorder
                DownMostBorderSet = True
            Else
                If DownMostBorder > CurrentDownMostBorder Then DownMostBorder = CurrentDownMostBorder
            End If

            Dim CurrentUpMostBorder As Integer = CurrentLayoutInstance.GetFarthestBorder(VeltaNoLayoutInstance.BorderDirections.Up)
            If Not UpMostMostBorderSet Then
                UpMostMostBorder = CurrentUpMostBorder
                UpMostMostBorderSet = True
            Else
                If UpMostMostBorder < CurrentUpMostBorder Then UpMostMostBorder = CurrentUpMostBorder
            End If

        Next
        Height = UpMostMostBorder - DownMostBorder
        Width = RightMostMostBorder - LeftMostBorder
        DrawContour = True
    End Sub

    ''' <summary>
    ''' Always returns an X axis and a Y axis through the block's position. When IsAngleOrthogonal
    ''' accepts the context angle, the edges of the transformed displayed rectangle add further axes
    ''' through GetSnapAxisFromGraphicsPath; at other angles only the two position axes are
    ''' returned.
    ''' </summary>
    Public Overrides Function SetSnapAxis(GraphicalContext As VeltaNoDictionary) As List(Of VeltaNoSnapAxis)
        Dim CurrentSnapAxisList As List(Of VeltaNoSnapAxis) = New List(Of VeltaNoSnapAxis)
        Dim UnetteredLocation As Point = GetContextPosition(GraphicalContext)
        CurrentSnapAxisList.Add(New VeltaNoSnapAxis(Me, UnetteredLocation, UnetteredLocation, VeltaNoSnapAxis.AxisOrientations.X))
        CurrentSnapAxisList.Add(New VeltaNoSnapAxis(Me, UnetteredLocation, UnetteredLocation, VeltaNoSnapAxis.AxisOrientations.Y))

        Dim CurrentGraphicalPath As GraphicsPath
        Dim CurrentContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)
        Dim CurrentContextLocation As Point
        If IsAngleOrthogonal(CurrentContextAngle) Then
            CurrentGraphicalPath = New GraphicsPath
            CurrentGraphicalPath.AddRectangle(DisplayedArea)

            CurrentContextAngle = GetContextAngle(GraphicalContext, False, False)
            CurrentContextLocation = GetContextPosition(GraphicalContext)
            Dim CurrentXScale As Single
            GetScaleFactors(GraphicalContext, 1, CurrentXScale, True)


            Dim CurrentTransformedPath As GraphicsPath = GetScaledAndTranslatedPath(CurrentGraphicalPath, CurrentXScale, 1, CurrentContextAngle, CurrentContextLocation)

            CurrentSnapAxisList = GetSnapAxisFromGraphicsPath(Me, CurrentTransformedPath, CurrentSnapAxisList)

            CurrentTransformedPath.Dispose()
        End If
        Return CurrentSnapAxisList
    End Function

    ''' <summary>
    ''' Feeds this block's own axes to the collector, then recurses into each child element with the
    ''' context extended by that child.
    ''' </summary>
    Public Overrides Sub CollectSnapAxis(ByRef SnapAxisCollector As VeltaNoSnapAxisCollector, GraphicalContext As VeltaNoDictionary)
        For Each CurrentSnapAxis As VeltaNoSnapAxis In OwnedSnapAxis(GraphicalContext)
            SnapAxisCollector.AddAxisCoordinates(CurrentSnapAxis)
        Next

        For Each CurrentChild As VeltaNoGraphicalElement In ChildrenGraphicalElements.List
            Dim CurrentContext As VeltaNoDictionary = New VeltaNoDictionary(GraphicalContext)
            CurrentContext.Add(CurrentChild)
            CurrentChild.CollectSnapAxis(SnapAxisCollector, CurrentContext)
        Next


    End Sub
    Public Enum SpacingOrientations
        Horizontal
        Vertical
        Horizontally = Horizontal
        Vertically = Vertical
    End Enum
    ''' <summary>
    ''' Lines up the objects at the ends of the given contexts along X or Y with RequiredSpacing
    ''' between neighbours. It needs at least two contexts, each ending in a graphical object, and
    ''' otherwise does nothing. Objects are sorted by context position, and objects at equal
    ''' positions keep their input order. The first object stays put; each following object is moved
    ''' so that its low edge sits RequiredSpacing past the previous object's high edge.
    ''' </summary>
    Public Sub SpaceObjectsEvenly(GraphicalContexts As List(Of VeltaNoDictionary), Orientation As SpacingOrientations, RequiredSpacing As Integer)
        If GraphicalContexts.Count < 2 Then Exit Sub
        For Each CurrentContext As VeltaNoDictionary In GraphicalContexts
            If CurrentContext.Count = 0 Then Exit Sub
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(CurrentContext.List(CurrentContext.Count - 1), VeltaNoGraphicalObject)
            If CurrentGraphicalObject Is Nothing Then Exit Sub
        Next

        Dim SortedContextList As List(Of VeltaNoDictionary) = New List(Of VeltaNoDictionary)
        ' The SortedList keyed by coordinate orders the objects, and objects sharing a coordinate
        ' go into one list under that key.
        Dim SortedPosition As SortedList(Of Integer, List(Of VeltaNoDictionary)) = New SortedList(Of Integer, List(Of VeltaNoDictionary))
        Select Case Orientation
            Case SpacingOrientations.Horizontal
                For Each CurrentContext As VeltaNoDictionary In GraphicalContexts
                    Dim CurrentGraphicalObject As VeltaNoGraphicalObject = CurrentContext.List(CurrentContext.Count - 1)
                    Dim CurrentContextList As List(Of VeltaNoDictionary) = Nothing
                    If Not SortedPosition.ContainsKey(CurrentGraphicalObject.GetContextPosition(CurrentContext).X) Then
                        CurrentContextList = New List(Of VeltaNoDictionary)
                        SortedPosition.Add(CurrentGraphicalObject.GetContextPosition(CurrentContext).X, CurrentContextList)
                    End If
                    CurrentContextList = SortedPosition(CurrentGraphicalObject.GetContextPosition(CurrentContext).X)
                    CurrentContextList.Add(CurrentContext)
                Next
            Case Else
                For Each CurrentContext As VeltaNoDictionary In GraphicalContexts
                    Dim CurrentGraphicalObject As VeltaNoGraphicalObject = CurrentContext.List(CurrentContext.Count - 1)
                    Dim CurrentContextList As List(Of VeltaNoDictionary) = Nothing
                    If Not SortedPosition.ContainsKey(CurrentGraphicalObject.GetContextPosition(CurrentContext).Y) Then
                        CurrentContextList = New List(Of VeltaNoDictionary)
                        SortedPosition.Add(CurrentGraphicalObject.GetContextPosition(CurrentContext).Y, CurrentContextList)
                    End If
                    CurrentContextList = SortedPosition(CurrentGraphicalObject.GetContextPosition(CurrentContext).Y)
                    CurrentContextList.Add(CurrentContext)
                Next
        End Select
        For Each CurrentSortedPosition As KeyValuePair(Of Integer, List(Of VeltaNoDictionary)) In SortedPosition
            For Each CurrentContext As VeltaNoDictionary In CurrentSortedPosition.Value
                SortedContextList.Add(CurrentContext)
            Next
        Next
        Dim PreviousGraphicalContext As VeltaNoDictionary = SortedContextList(0)
        Dim CurrentIndex As Integer = 1
        Do
            Dim PreviousGraphicalObject As VeltaNoGraphicalObject = PreviousGraphicalContext.List(PreviousGraphicalContext.Count - 1)
            Dim PreviousPosition As Point = PreviousGraphicalObject.GetContextPosition(PreviousGraphicalContext)
            Dim CurrentGraphicalContext As VeltaNoDictionary = SortedContextList(CurrentIndex)
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = CurrentGraphicalContext.List(CurrentGraphicalContext.Count - 1)
            Dim CurrentPosition As Point = CurrentGraphicalObject.GetContextPosition(CurrentGraphicalContext)
            Dim XOffset As Integer
            Dim WantedPosition As Integer
            Select Case Orientation
                Case SpacingOrientations.Horizontal
                    ' Example: the previous object is at X 0 with a right edge of 100, the spacing
                    ' is 20, and the current object is at X 500 with a left edge of -10. Then
                    ' XOffset = 130 and WantedPosition = 370, so the stored X drops by 370 to 130
                    ' (when stored and context positions agree) and its left edge lands at 120 =
                    ' 100 + 20.
                    XOffset = (PreviousPosition.X + PreviousGraphicalObject.DisplayedArea.Right + RequiredSpacing) - CurrentGraphicalObject.DisplayedArea.X
                    WantedPosition = CurrentPosition.X - XOffset
                    CurrentGraphicalObject.StoredPosition = New Point(CurrentGraphicalObject.StoredPosition.X - WantedPosition, CurrentGraphicalObject.StoredPosition.Y)
                    ' Caches are reset after each move so the next round reads this object's new
                    ' position as the previous position.
                    ResetCashedValues(True)
                Case Else
                    Dim YOffset As Integer
                    Dim OrdinateWantedPosition As Integer
                    YOffset = (PreviousPosition.Y + PreviousGraphicalObject.DisplayedArea.Bottom + RequiredSpacing) - CurrentGraphicalObject.DisplayedArea.Y
                    OrdinateWantedPosition = CurrentPosition.Y - YOffset
                    CurrentGraphicalObject.StoredPosition = New Point(CurrentGraphicalObject.StoredPosition.X, CurrentGraphicalObject.StoredPosition.Y - OrdinateWantedPosition)
                    ResetCashedValues(True)
            End Select

            PreviousGraphicalContext = CurrentGraphicalContext
            CurrentIndex += 1
            ' The loop ends once every object after the first has been placed.
            If CurrentIndex > SortedContextList.Count - 1 Then Exit Sub
        Loop

    End Sub
    ''' <summary>
    ''' Pin-out blocks are labelled "Pin-out block"; all others are labelled "Layout".
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Select Case PinOutBlock
            Case True
                Return "Pin-out block"
            Case Else
                Return "Layout"
        End Select

    End Function
    ''' <summary>
    ''' Narrows the catalogue structure before the base mapping. Every element except layout blocks
    ''' with the same PinOutBlock value is removed from the dictionary built from the collection, so
    ''' a pin-out block maps only to pin-out blocks and a normal block only to normal ones.
    ''' </summary>
    Public Overrides Function MapObjectWithCatalogueItem(CatalogueItemObjectStructureCollection As VeltaNoDictionary, MappedObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)) As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
        Dim CurrentCatalogueItemLayoutBlocks As New VeltaNoDictionary
        Dim ModifiedCatalogueStructureForBlock As New VeltaNoDictionary(CatalogueItemObjectStructureCollection)

        For Each CurrentCatalogueElement As VeltaNoWorkObject In CatalogueItemObjectStructureCollection.List
            Dim CurrentLayoutBlock As VeltaNoLayoutBlock = TryCast(CurrentCatalogueElement, VeltaNoLayoutBlock)
            If Not CurrentLayoutBlock Is Nothing AndAlso CurrentLayoutBlock.PinOutBlock = PinOutBlock Then Continue For
            CurrentCatalogueItemLayoutBlocks.Add(CurrentCatalogueElement)
        Next

        For Each CurrentCatalogueItemLayoutBlock As VeltaNoWorkObject In CurrentCatalogueItemLayoutBlocks.List
            ModifiedCatalogueStructureForBlock.Remove(CurrentCatalogueItemLayoutBlock)
        Next
        Return MyBase.MapObjectWithCatalogueItem(ModifiedCatalogueStructureForBlock, MappedObjects)
    End Function
    ''' <summary>
    ''' After the base notification, reacts by property name. An active-layer change refreshes the
    ''' layer buttons. Size and offset changes reset the graphical caches, refresh the UI, and zoom
    ''' to fit when a UI exists, the block has no instance and refresh is not suspended. A
    ''' dimensions change rebuilds the ribbon outside environment loading, offset changes also move
    ''' the children, and a contour change refreshes the ribbon.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

        Dim CurrentProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If Not CurrentProperty Is Nothing Then
            If CurrentProperty.Name = "Active layer" Then SetLayoutViewItemsStatus()
            If CurrentProperty.Name = "Width" Or CurrentProperty.Name = "Height" Or CurrentProperty.Name = "Insertion point X offset" Or CurrentProperty.Name = "Insertion point Y offset" Then
                ResetGraphicalCashes()
                Raise_UIRefresh()
                If Not Session.ActiveUI Is Nothing And LayoutInstance Is Nothing And Not Session.SuspendRefresh Then Session.ActiveUI.ZoomAll()
            End If
            If CurrentProperty.Name = "Show dimensions" Then
                If Not Session.ActiveUI Is Nothing AndAlso Not VeltaNoEnvironment.EnvironmentLoading Then
                    Session.ActiveUI.SetRibbon()
                    Session.RefreshGUIs()
                End If

            End If
            ' The graphical reset above cleared the offset definitions, so the next read reloads
            ' XOffSet and YOffSet and records the previous values that
            ' UpdateBlockContentAfterOffsetChange subtracts.
            If CurrentProperty.Name = "Insertion point X offset" Or CurrentProperty.Name = "Insertion point Y offset" Then
                UpdateBlockContentAfterOffsetChange()
                Raise_UIRefresh()
            End If
            If CurrentProperty.Name = "Draw contour" Then
                If Not Session.ActiveUI Is Nothing Then Session.ActiveUI.SetRibbon()
            End If
        End If
    End Sub
    ''' <summary>
    ''' When the query result requeries itself, the old result is removed and replaced by the new
    ''' one, which rewires the WithEvents handler. Listeners are told the block changed, and the
    ''' sub-layout list is dropped so the next SubLayouts access rebuilds it from the new results.
    ''' </summary>
    Private Sub _CurrentQueryResult_Requeried(ByVal NewQueryResult As VeltaNoQueryResult) Handles _QueryResult.Requeried
        If Not _QueryResult Is Nothing Then _QueryResult.Remove()
        _QueryResult = NewQueryResult
        RaiseEvent_ObjectValueChanged(Nothing)
        _SubLayouts = Nothing
    End Sub

End Class
