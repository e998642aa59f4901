' Places a layout block inside a parent layout block as a positioned graphical object, the
' instance, and draws that block at the instance's position. The instanced block is reached
' through a "LayoutInstanceOf" relational link and cached in _CashedInstanceOf. Drawing, hit
' testing, export, snap axes and context building mostly copy the incoming graphical context,
' append the instanced block (and sometimes a nested instance), then hand the work to that block,
' so a context grows by one level for each nesting depth. Construction links the block, deletes
' the block's previous instance and realigns located-in values across the instance's descendants.
' Deletion cascades to child instances, the owning rail or wire duct and, when it is not shown
' graphically, the top-most component; the reset overrides clear the cached block and also reset
' the linked block.
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoLayoutInstance
    Inherits VeltaNoGraphicalObject


#Region "Constructors"
    ''' <summary>
    ''' Passes the blank creation flag straight to the base. This constructor makes no construction
    ''' point, no "LayoutInstanceOf" link and no located-in adjustment.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As ElviNo.VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Order matters here: the viewer check first, then the construction point, then removal of the
    ''' block's existing instance, then the link, then the located-in adjustment (which needs
    ''' InstanceOf and so must follow the link). The parent is told about the new child only when
    ''' FromDerivedClass is False; a derived constructor passing True keeps the event from firing
    ''' before the derived part of the constructor has run.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoLayoutBlock, ByVal InstancedLayoutBlock As VeltaNoLayoutBlock, ByVal ReferencePosition As System.Drawing.Point, Optional ByVal ClassName As String = "Layout instance", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        ' ClassName, IsSystem, ReadOnly and GraphicalContext are forwarded to the base unchanged.
        MyBase.New(Parent, ClassName, IsSystem, [ReadOnly], True, GraphicalContext)

        Dim ViewerState As Integer = 1
        Dim Res As Integer


        'Vérification de DrawBalloon 
        Res = Session.GetViewerStatusForFunctionCall("LayoutElement", True, ViewerState)
        ' Any result of zero or more counts as a refusal: _CreationError is set and the
        ' constructor leaves before creating a construction point or any link.
        If Res > -1 Then
            _CreationError = True
            Exit Sub
        End If

        ' Creates the construction point owned by this instance at the reference X and Y
        ' coordinates.
        Dim ConstructionPoint As New VeltaNoConstructionPoint(Me, "Construction Point", ReferencePosition.X, ReferencePosition.Y, False, False, True)

        ' If the block already has an instance, that instance is deleted before this one links to
        ' it. Its last argument is DeleteFromCutOperation = True, so in this class's DeleteObject
        ' the old instance skips the child-instance, rail or wire-duct and top-most component
        ' deletions and leaves the shared block alive.
        If InstancedLayoutBlock.LayoutInstance IsNot Nothing Then
            InstancedLayoutBlock.LayoutInstance.DeleteObject(True, False, False, True)

        End If

        ' InstanceOf later finds the block by following links named "LayoutInstanceOf" in the From
        ' direction, so the name here and in the reset methods must match.
        Me.LinkWith(InstancedLayoutBlock, "LayoutInstanceOf", Nothing, True)

        ' Runs after the link so that GetLayoutDescendency sees a non-Nothing InstanceOf and
        ' includes this instance.
        EnsureProperLocatedInValue()

        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

#End Region

#Region "Instance handling"
#Region "Instance"
    ''' <summary>
    ''' Caches the block found by InstanceOf. ResetCashedValues and ResetCachedLinksAndObjects set
    ''' it back to Nothing. While no link exists it stays Nothing, and the link lookup is repeated
    ''' on every read.
    ''' </summary>
    Private _CashedInstanceOf As VeltaNoLayoutBlock = Nothing
    Public ReadOnly Property InstanceOf As VeltaNoLayoutBlock
        Get
            Dim LayoutBlockList As VeltaNoDictionary
            If _CashedInstanceOf Is Nothing Then
                ' Only the first linked object is used. If it is not a VeltaNoLayoutBlock, TryCast
                ' yields Nothing and nothing is cached.
                LayoutBlockList = LinkedObjects(VeltaNoRelationalLink.LinkDirections.From, "LayoutInstanceOf")
                If LayoutBlockList.Count > 0 Then
                    _CashedInstanceOf = TryCast(LayoutBlockList.List(0), VeltaNoLayoutBlock)
                End If
            End If
            Return _CashedInstanceOf
        End Get
    End Property
#End Region
#End Region

#Region "Hit test"
    ''' <summary>
    ''' Tests nested content first and then the instance's own rectangle. When a nested object is
    ''' hit, the ByRef Context is replaced by the extended context, so the caller receives the path
    ''' from its root down to the hit object. Context.List(0) must exist, because its Scale(1) sets
    ''' the margin offset scale.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As System.Drawing.Point, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing) As VeltaNoGraphicalElement

        Dim ContextGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        Dim HitTestResult As VeltaNoGraphicalElement = Nothing
        Dim ContextActiveLayer As VeltaNoLayoutBlock.Layers
        Dim Posit As System.Drawing.Point
        Dim GrPath As System.Drawing.Drawing2D.GraphicsPath
        Dim PertinentAngle As Integer
        Dim Scale1 As Single
        Dim Scale2 As Single

        ' A hidden instance, or one with no linked block, is never hit and never forwards the test
        ' to its content.
        If Displayed = False Then
            Return Nothing
        End If

        If InstanceOf Is Nothing Then
            Return Nothing
        End If

        ContextActiveLayer = GetContextActiveLayer(Context)
        Posit = GetContextPosition(Context, False, 0)
        ' Nested testing happens only on the main view layer. On any other active layer, only the
        ' instance rectangle is tested.
        If ContextActiveLayer = VeltaNoLayoutBlock.Layers.MainView Then
            'Test object by object for elements under the layout instance
            For Each GraphObj As VeltaNoGraphicalObject In InstanceOf.MainViewLayer.AssociatedGraphicalObjects.List
                ' Nested layout instances are always tried, and other objects only when they are
                ' SubSelectable. Objects are tried in list order and the first hit wins.
                If TypeOf GraphObj Is VeltaNoLayoutInstance Or GraphObj.SubSelectable = True Then
                    Dim NewContext As VeltaNoDictionary
                    NewContext = New VeltaNoDictionary(Context)
                    NewContext.Add(InstanceOf, "")
                    NewContext.Add(GraphObj, "")
                    ' The nested object sees the context extended by the block and by itself. It
                    ' gets source scale 1, no source position and ShowEmptyAttributeNames False,
                    ' whatever this call received.
                    HitTestResult = GraphObj.HitTest(NewContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, 1, False, Nothing, MarginOffSet)
                    If HitTestResult Is Nothing = False Then
                        ' Only a successful nested hit replaces the caller's context; a miss
                        ' leaves Context unchanged.
                        Context = NewContext
                        Return HitTestResult
                    End If
                End If
            Next
        End If



        GrPath = New System.Drawing.Drawing2D.GraphicsPath
        ' The rectangle is the block's displayed area (GetDisplayedArea), positioned and rotated
        ' below from the context.
        GrPath.AddRectangle(DisplayedArea) 'DisplayedArea is in relative coordinates regarding the GCP
        PertinentAngle = GetPertinentAngle(Context)
        ' With a parent and scaling considered, the two scales are the parent's combined scales
        ' (flag False and True) times the zoom. For example, a combined scale of 2 at zoom 0.5
        ' gives 1. Otherwise both scales are just the zoom ratio.
        If ParentGraphicalElement Is Nothing = False And ConsiderScale = True Then
            Scale1 = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
            Scale2 = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
        Else
            Scale1 = ZoomRatio
            Scale2 = ZoomRatio
        End If
        GrPath = GetScaledAndTranslatedPath(GrPath, Scale1, Scale2, PertinentAngle, Posit, Nothing)
        GrPath = GetPathOffSetted(GrPath, ZoomRatio * ContextGraphicalElement.Scale(1), MarginOffSet)
        If HitTestResult Is Nothing = True Then
            If GrPath.IsVisible(AbsoluteMousePosition) = True Then
                ' An instance that is already selected is reported as hit only while
                ' VeltaNoGlobalStuff.MouseDelta is empty; an unselected instance is always
                ' reported when the point is inside.
                If SelectedObjects.ContainsVeltaNoObject(Me) = False OrElse VeltaNoGlobalStuff.MouseDelta.IsEmpty = True Then
                    HitTestResult = Me
                End If
            End If
        End If
        GrPath.Dispose()

        Return HitTestResult
    End Function
    ''' <summary>
    ''' Returns a new, empty GraphicsPath on every call, so the instance contributes no outline
    ''' through this property and each caller owns the path it gets.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As ElviNo.VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            Return New System.Drawing.Drawing2D.GraphicsPath
        End Get
    End Property
#End Region

#Region "Parent rail, localization and positioning"
        ''' <summary>
        ''' Gives the parent block's parent work object only when it is a VeltaNoRail, and Nothing
        ''' when there is no parent block or the work object is of another type.
        ''' </summary>
        Public ReadOnly Property ParentRail() As VeltaNoRail
            Get
                If ParentLayoutBlock Is Nothing Then
                    Return Nothing
                Else
                    Return TryCast(ParentLayoutBlock.ParentWorkObject, VeltaNoRail)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Caches the position read from Position (relative X and Y with arguments 1, False). The
        ''' cache counts as unset while it is empty, so an instance at (0,0) re-reads Position on
        ''' every access. Any exception returns Nothing, which for a Point is (0,0).
        ''' </summary>
        Public Overrides Property StoredPosition() As System.Drawing.Point
            Get
                Try
                    If _CashedStoredPosition.IsEmpty = True Then
                        _CashedStoredPosition = New System.Drawing.Point(Position.RelativeX(1, False), Position.RelativeY(1, False))
                    End If
                    Return _CashedStoredPosition
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(ByVal value As System.Drawing.Point)
                ' Writes go to the base property; this getter keeps its own _CashedStoredPosition.
                MyBase.StoredPosition = value
            End Set
        End Property
        ''' <summary>
        ''' Top edge, with Y growing upward: position Y plus displayed height minus the block's
        ''' YOffSet. For example, Y = 100, height 40 and YOffSet 10 give 130. It reads
        ''' InstanceOf.YOffSet, so a linked block is required. Without a context it uses
        ''' StoredPosition.
        ''' </summary>
        Public ReadOnly Property FarUpPosition(Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As Integer
            Get
                Dim Position As Point

                If GraphicalContext Is Nothing Then
                    Position = StoredPosition
                Else
                    Position = GetContextPosition(GraphicalContext, False, 0)
                End If
                Return Position.Y + DisplayedArea.Height - InstanceOf.YOffSet
            End Get
        End Property
        ''' <summary>
        ''' Bottom edge: position Y minus YOffSet. For example, Y = 100 and YOffSet 10 give 90. Like
        ''' FarUpPosition it needs a linked block, and it matches GetFarthestBorder Down for an
        ''' instance that has no children.
        ''' </summary>
        Public ReadOnly Property FarDownPosition(Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As Integer
            Get
                Dim Position As Point

                If GraphicalContext Is Nothing Then
                    Position = StoredPosition
                Else
                    Position = GetContextPosition(GraphicalContext, False, 0)

                End If
                Return Position.Y - InstanceOf.YOffSet
            End Get
        End Property






#End Region

#Region "Overides"
        ''' <summary>
        ''' A linked instance shows the block's label, so instances of the same block display the
        ''' same text.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
            Get
                If InstanceOf IsNot Nothing Then
                    Return InstanceOf.DisplayedLabel(UseExtendedLabel)
                Else
                    Return MyBase.DisplayedLabel(UseExtendedLabel)
                End If
            End Get
        End Property
        ''' <summary>
        ''' When the parent block belongs to a rail and that block is itself instanced, the top
        ''' level is the block holding that outer instance, one level up. A non-Nothing ParentRail
        ''' implies ParentLayoutBlock is set, so the second test can read it.
        ''' </summary>
        Public Overrides ReadOnly Property TopLevelParentGraphicalElement() As VeltaNoGraphicalElement
            Get

                If ParentRail Is Nothing = False AndAlso ParentLayoutBlock.LayoutInstance Is Nothing = False Then
                    Return ParentLayoutBlock.LayoutInstance.ParentLayoutBlock
                Else
                    Return MyBase.TopLevelParentGraphicalElement
                End If

            End Get
        End Property
        ''' <summary>
        ''' Same rule as TopLevelParentGraphicalElement, returned as a graphical object.
        ''' </summary>
        Public Overrides ReadOnly Property TopLevelParentGraphicalObject() As VeltaNoGraphicalObject
            Get
                If ParentRail Is Nothing = False AndAlso ParentLayoutBlock.LayoutInstance Is Nothing = False Then
                    Return ParentLayoutBlock.LayoutInstance.ParentLayoutBlock
                Else
                    Return MyBase.TopLevelParentGraphicalObject
                End If

            End Get
        End Property

#Region "EnforcedParent"
        ''' <summary>
        ''' The boolean is only trusted while the property definition is cached. The getter fills
        ''' both on its first successful read, and the setter clears the definition so the next read
        ''' goes back to the stored value.
        ''' </summary>
        Private _CashedEnforcedParent As Boolean = False
        Private _CashedEnvorcedParentPropertyDefinition As VeltaNoPropertyDefinition = Nothing
        Public Property EnforcedParent() As Boolean
            Get
                Dim PropertyValue As String

                ' Without a class there is no "Enforced Parent" property to read, so the answer is
                ' False.
                If [Class] Is Nothing = True Then
                    Return False
                End If
                If _CashedEnvorcedParentPropertyDefinition Is Nothing Then
                    _CashedEnvorcedParentPropertyDefinition = [Class].GetPropertyDefinitionByName("Enforced Parent", True)
                    ' A class without the property definition reads as False, and nothing is
                    ' cached, so the lookup is repeated on the next read.
                    If _CashedEnvorcedParentPropertyDefinition Is Nothing Then
                        Return False
                    End If
                    PropertyValue = _CashedEnvorcedParentPropertyDefinition.GetValue(Me, True)
                    ' Only cstVeltaNoTRUE reads as True; any other stored string reads as False.
                    If PropertyValue = cstVeltaNoTRUE Then
                        ' Cached together with the definition, later reads return this value
                        ' without calling GetValue again.
                        _CashedEnforcedParent = True
                    Else
                        _CashedEnforcedParent = False
                    End If
                End If
                Return _CashedEnforcedParent
            End Get
            Set(ByVal value As Boolean)
                If [Class] Is Nothing = True Then
                    Exit Property
                End If
                ' Reading EnforcedParent here may fill the cache. The stored value is written only
                ' when it actually changes, as one of the two string constants.
                If value <> EnforcedParent Then
                    _CashedEnvorcedParentPropertyDefinition = [Class].GetPropertyDefinitionByName("Enforced Parent", True)
                    If _CashedEnvorcedParentPropertyDefinition Is Nothing Then
                        Exit Property
                    End If
                    Select Case value
                        Case True
                            _CashedEnvorcedParentPropertyDefinition.SetValue(Me, cstVeltaNoTRUE, True, False)
                        Case Else
                            _CashedEnvorcedParentPropertyDefinition.SetValue(Me, cstVeltaNoFALSE, True, False)
                    End Select
                    ' Clearing the definition makes the next Get re-read the stored string instead
                    ' of returning the old cached boolean.
                    _CashedEnvorcedParentPropertyDefinition = Nothing
                End If
            End Set
        End Property
#End Region
        ''' <summary>
        ''' True exactly when the runtime type is VeltaNoStretchableLayoutInstance or derives from
        ''' it.
        ''' </summary>
        Public ReadOnly Property Stretchable As Boolean
            Get
                If TypeOf Me Is VeltaNoStretchableLayoutInstance = True Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' A linked instance returns the block's tools, asked for with Nothing and False. The
        ''' InitialCallerObject and FullConf given here are used only when there is no block.
        ''' </summary>
        Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
            Get
                Select Case InstanceOf Is Nothing = False
                    Case True
                        Return InstanceOf.ConfigurationTools(Nothing, False)
                    Case Else
                        Return MyBase.ConfigurationTools(InitialCallerObject, FullConf)
                End Select
            End Get
        End Property

#Region "Ensures the proper displayed area and drawing offset : :-)"
        ''' <summary>
        ''' Looks for links between the work object and its located-in object, with no direction
        ''' filter and no name filter. It returns the first such link, or Nothing when there is
        ''' none; any further links are ignored.
        ''' </summary>
        Private Function GetContextualLinkIfExists(ByVal LayedOutWorkObject As VeltaNoWorkObject) As VeltaNoRelationalLink
            Dim Links As VeltaNoDictionary
            Links = LayedOutWorkObject.GetLinksWithObject(LayedOutWorkObject.LocatedIn(False), VeltaNoRelationalLink.LinkDirections.None, "")
            If Links.Count > 0 Then
                Return Links.List(0)
            Else
                Return Nothing
            End If

        End Function
#End Region

#Region "Cash deletion"
    ''' <summary>
    ''' When the base returns False, nothing more is cleared and False is passed on. Otherwise the
    ''' cached block is dropped, so the next InstanceOf read follows the link again.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            Return False
        End If
        _CashedInstanceOf = Nothing
        Return True
    End Function
    ''' <summary>
    ''' After the base reset, every link whose cardinality rule is named "LayoutInstanceOf" has its
    ''' layout block's graphical caches reset with SkipParentReset True. The same
    ''' AlreadyResetObjects set is shared, so objects already handled in this pass are not reset
    ''' twice through it.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then
            Return False
        End If
        For Each RelationalLink As VeltaNoRelationalLink In _RelationalLinks.List
            If RelationalLink.CardinalityRule IsNot Nothing AndAlso RelationalLink.CardinalityRule.Name = "LayoutInstanceOf" Then
                Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(RelationalLink.GetLinkedObject(Me), VeltaNoLayoutBlock)
                If LayoutBlock IsNot Nothing Then
                    LayoutBlock.ResetGraphicalCashes(True, AlreadyResetObjects)
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Besides the base reset, drops the cached block and resets the cached values, children
    ''' included, of each object linked by a "LayoutInstanceOf" link, sharing AlreadyResetObjects.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) = False Then
            Return False
        End If
        _CashedInstanceOf = Nothing
        For Each RelationalLink As VeltaNoRelationalLink In _RelationalLinks.List
            If RelationalLink.CardinalityRule IsNot Nothing AndAlso RelationalLink.CardinalityRule.Name = "LayoutInstanceOf" Then
                Dim LayoutBlock As VeltaNoObject = RelationalLink.GetLinkedObject(Me)
                If LayoutBlock IsNot Nothing Then
                    LayoutBlock.ResetCashedValues(True, AlreadyResetObjects)
                End If
            End If
        Next
        Return True
    End Function
#End Region

#Region "Drawing"
    ''' <summary>
    ''' The base draws first. The block is then drawn through DrawFromInstance in the context
    ''' extended by the block, using the parent block's active layer rather than the context's.
    ''' Last, a contour rectangle is added when the block asks for one. Nothing beyond the base
    ''' drawing happens when the block or its work object is missing.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)

        Dim ContextGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

        If InstanceOf Is Nothing Then
            Exit Sub
        End If
        If InstanceOf.ParentWorkObject Is Nothing Then
            Exit Sub
        End If

        Dim ContextActiveLayer As VeltaNoLayoutBlock.Layers

        ContextActiveLayer = GetContextActiveLayer(Context)


        Dim NewContext As New VeltaNoDictionary(Context)
        NewContext.Add(InstanceOf, "")
        InstanceOf.DrawFromInstance(NewContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, Me.ParentLayoutBlock.ActiveLayer, DrawingAreaOffSet, True, 0, 1, SourcePosition, MarginOffSet, False, True, False)

        ' The contour is drawn only when the block's DrawContour is set and the context layer is
        ' not DrillHolePattern. Because this is And rather than AndAlso, both operands are
        ' evaluated.
        If InstanceOf.DrawContour = True And ContextActiveLayer <> VeltaNoLayoutBlock.Layers.DrillHolePattern Then

            Dim GraphicsPath1 As System.Drawing.Drawing2D.GraphicsPath
            Dim PertinentAngle As Integer
            Dim Posit As System.Drawing.Point
            Dim Scale1 As Single

            GraphicsPath1 = New System.Drawing.Drawing2D.GraphicsPath
            GraphicsPath1.AddRectangle(DisplayedArea) 'DisplayedArea is in relative coordinates regarding the GCP
            PertinentAngle = GetPertinentAngle(Context)


            Posit = GetContextPosition(Context, False, 0)


            ' Scale1 is taken from GetScaleFactors for this context and zoom; the path's second
            ' scale is the plain zoom ratio.
            GetScaleFactors(Context, ZoomRatio, Scale1, ConsiderScale)

            ' The drawing offset is converted back to unzoomed units. CInt rounds halves to even,
            ' so an X offset of 25 at zoom 2 gives 12.5, which becomes 12.
            Dim OffsetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim OffsetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim OffSet As New System.Drawing.Point(OffsetX, OffsetY)

            GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            Dim ScaledPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(GraphicsPath1, Scale1, ZoomRatio, PertinentAngle, Posit, OffSet)
            ' The margin offset is scaled by the zoom times Scale(1) of the outermost context
            ' element, the same as in HitTest, so the drawn contour and the hit area line up.
            ScaledPath = GetPathOffSetted(ScaledPath, ZoomRatio * ContextGraphicalElement.Scale(1), MarginOffSet)
            GraphicalDisplayGraphics.DrawPath(InstanceOf.ContourPen(ZoomRatio, Context), ScaledPath)
            ScaledPath.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Draws nothing for a layout instance.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
    End Sub
    ''' <summary>
    ''' Fills the instance rectangle, with the same position, angle, scale and offsets as the
    ''' contour in Draw. The given brush is used when there is one; otherwise the block's
    ''' highlighted brush for the back color is used, which needs a linked block.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        Dim ContextGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        Dim GrPath1 As New System.Drawing.Drawing2D.GraphicsPath
        GrPath1.AddRectangle(DisplayedArea)
        Dim Scale1 As Single
        GetScaleFactors(Context, ZoomRatio, Scale1, ConsiderScale)
        Dim OffsetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim OffsetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        Dim DrawingOffset As New System.Drawing.Point(OffsetX, OffsetY)
        Dim PertinentAngle As Integer = GetPertinentAngle(Context)
        Dim Posit As System.Drawing.Point = GetContextPosition(Context, False, 0)
        Dim PathToDraw As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(GrPath1, Scale1, ZoomRatio, PertinentAngle, Posit, DrawingOffset)
        PathToDraw = GetPathOffSetted(PathToDraw, ZoomRatio * ContextGraphicalElement.Scale(1), MarginOffSet)
        Dim SolidBrush As System.Drawing.SolidBrush
        If BrushForHighlight Is Nothing Then
            SolidBrush = InstanceOf.HighlightedBrush(BackColor)
        Else
            SolidBrush = BrushForHighlight
        End If
        GraphicalDisplayGraphics.FillPath(SolidBrush, PathToDraw)
        PathToDraw.Dispose()
    End Sub
    ''' <summary>
    ''' Selection is drawn in two parts: the block's own selection marks in the context extended by
    ''' the block, then the position's selection in the context extended by Position. Nothing is
    ''' drawn when the block or its work object is missing.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)

        Dim NewContext As VeltaNoDictionary

        If InstanceOf Is Nothing Then
            Exit Sub
        End If
        If InstanceOf.ParentWorkObject Is Nothing Then
            Exit Sub
        End If


        NewContext = New VeltaNoDictionary(Context)
        NewContext.Add(InstanceOf, "")
        ' The block receives the parent block's active layer, DrawParentGrouping False, angle 0,
        ' scale 1 and no source position, whatever values this call was given.
        InstanceOf.DrawSelectedFromInstance(NewContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, Me.ParentLayoutBlock.ActiveLayer, ForActiveView, DrawingAreaOffSet, False, DrawConstructionPoints, ConsiderScale, 0, 1, Nothing, MarginOffSet, False, True)


        NewContext = New VeltaNoDictionary(Context)
        NewContext.Add(Position, "")

        ' The position is drawn with the caller's angle, scale and source position and with True
        ' for both construction point flags.
        Position.DrawSelected(NewContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, True, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

    End Sub
#End Region

#Region "Format Painter Paste"
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
        'do nothing
    End Sub
#End Region

#Region "Get Displayed Area"
    ''' <summary>
    ''' The instance has the block's displayed area. With no block, Nothing gives an empty rectangle
    ''' at (0,0), so hit tests and contours work on zero size.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As System.Drawing.Rectangle
        Dim Area As System.Drawing.Rectangle

        If InstanceOf IsNot Nothing Then
            Area = InstanceOf.DisplayedArea
        Else
            Area = Nothing
        End If

        Return Area

    End Function

    ''' <summary>
    ''' Collects every context path that leads to SourceGraphicalElement through this instance. Me
    ''' is pushed onto the shared CurrentContext, a copy is stored when the target is Me, otherwise
    ''' the search descends into the block, and Me is removed again so the caller's context comes
    ''' back unchanged. For example, with CurrentContext [Root] and the target being this instance,
    ''' [Root, Me] is added.
    ''' </summary>
    Public Overrides Function GetGraphicalContextForObject(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, Optional ByVal CurrentContext As VeltaNoDictionary = Nothing, Optional ByVal ExistingContexts As System.Collections.Generic.List(Of VeltaNoDictionary) = Nothing) As System.Collections.Generic.List(Of VeltaNoDictionary)

        If ExistingContexts Is Nothing = True Then
            ExistingContexts = New System.Collections.Generic.List(Of VeltaNoDictionary)
        End If
        If SourceGraphicalElement Is Nothing Then
            Return ExistingContexts
        End If
        If CurrentContext Is Nothing Then
            CurrentContext = New VeltaNoDictionary
        End If
        'Verify if we are at SourceGraphicalElement level
        CurrentContext.Add(Me, "") 'ajoute la layoutinstance dans le contexte
        ' A copy is stored because CurrentContext keeps being changed while the search continues.
        If SourceGraphicalElement Is Me Then
            ExistingContexts.Add(New VeltaNoDictionary(CurrentContext))
        Else
            'add the contexts from the instanceOf layout block
            If InstanceOf Is Nothing = False Then
                ExistingContexts = InstanceOf.GetGraphicalContextForObject(SourceGraphicalElement, CurrentContext, ExistingContexts)
            End If
        End If
        CurrentContext.Remove(Me)
        Return ExistingContexts
    End Function

    ''' <summary>
    ''' Returns the rectangle's corner points in parent coordinates: rotated by the context angle,
    ''' plus InducedAngle for a stretchable instance, and placed at the context position with zoom
    ''' 1. AddRectangle gives four points, each rounded with CInt. An exception leaves whatever
    ''' points were already gathered, possibly none.
    ''' </summary>
    Protected Function GetDisplayedAreaCornersPointList(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal [Position] As System.Drawing.Point = Nothing) As System.Collections.Generic.List(Of System.Drawing.Point)
        Dim PointList As New System.Collections.Generic.List(Of System.Drawing.Point)
        Dim ScaleFactor As Single

        Try
            Using GrPath As New System.Drawing.Drawing2D.GraphicsPath

                GrPath.AddRectangle(DisplayedArea)
                Dim PertinentAngle As Integer = GetContextAngle(GraphicalContext, False, False)
                Dim SLI As VeltaNoStretchableLayoutInstance = TryCast(Me, VeltaNoStretchableLayoutInstance)
                If SLI IsNot Nothing Then
                    PertinentAngle = PertinentAngle + SLI.InducedAngle
                End If
                Dim Posit As System.Drawing.Point = GetContextPosition(GraphicalContext, False, 0)

                GetScaleFactors(GraphicalContext, 1, ScaleFactor, True)

                Dim ScaledPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(GrPath, ScaleFactor, 1, PertinentAngle, Posit, Nothing)


                For Each PathPoint As System.Drawing.PointF In ScaledPath.PathPoints
                    PointList.Add(New System.Drawing.Point(CInt(PathPoint.X), CInt(PathPoint.Y)))
                Next
            End Using

        Catch ex As Exception
            'do nothing
        End Try

        Return PointList
    End Function

    ''' <summary>
    ''' Counts corners of the rectangle inside the selection box. Any exception makes the result
    ''' None.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As System.Drawing.Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As ElviNo.VeltaNoGraphicalObject.SelectionAreaResults
        Dim SelectionCount As Integer

        If AlreadySelectedGraphicalContexts Is Nothing Then
            AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList
        End If
        Try

            ' The position given here is read with the second GetContextPosition flag set to True.
            For Each ArePoint As Point In GetDisplayedAreaCornersPointList(GraphicalContext, GetContextPosition(GraphicalContext, True, 0))

                If IsPointWithinSelectionArea(ArePoint, SelectionArea) = True Then
                    SelectionCount += 1
                    'if drawn from right to left then consider a point in selection is enough

                    If SelectionArea.Width < 0 Then
                        ' When the box was drawn with negative width, the first corner inside
                        ' records the context and gives Partial at once.
                        AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                        Return SelectionAreaResults.Partial
                    End If
                End If

            Next

            ' Complete needs all four corners inside. For example, a box drawn left to right
            ' holding three corners gives count 3 and goes on to the nested check.
            If SelectionCount = 4 Then
                AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                Return SelectionAreaResults.Complete
            End If

            'Verify sub layout instances
            If InstanceOf Is Nothing = False Then
                ' Nested instances on the block's current layer are tested with the context
                ' extended by the block and the nested instance. Their hits only add entries to
                ' AlreadySelectedGraphicalContexts; this call still returns None.
                For Each Obj As VeltaNoGraphicalObject In InstanceOf.CurrentLayer.AssociatedGraphicalObjects.List
                    Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(Obj, VeltaNoLayoutInstance)
                    If LayoutInstance Is Nothing = False Then
                        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
                        NewContext.Add(InstanceOf, "")
                        NewContext.Add(LayoutInstance, "")
                        LayoutInstance.SelectionAreaHitTest(NewContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                    End If
                Next
            End If

        Catch ex As Exception
            'do nothing
        End Try

        Return SelectionAreaResults.None

    End Function
#End Region

    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        'Do nothing for the moment
    End Sub

#Region "Cut/Copy/Paste"
    ''' <summary>
    ''' After the base copy, the block's work object is also copied and added to the clipboard's
    ''' secondary objects, so the instanced content travels with the instance.
    ''' </summary>
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)

        If InstanceOf Is Nothing = False AndAlso InstanceOf.ParentWorkObject IsNot Nothing Then
            InstanceOf.ParentWorkObject.Copy(False, True)
            Session.ClipBoard.SecondaryObjects.Add(InstanceOf.ParentWorkObject)
        End If
    End Sub
    ''' <summary>
    ''' Cutting does no extra work here; the cascade in DeleteObject depends on
    ''' DeleteFromCutOperation.
    ''' </summary>
    Public Overrides Sub Cut(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False, Optional ByVal ResetFunctionCall As Boolean = True)

        'base cut copy the selection 
        MyBase.Cut(ClearCopiedObjectList, ForceCTRLPressed, ResetFunctionCall)

    End Sub
    ''' <summary>
    ''' The block and parent block are kept in locals before the base deletion, so the later cache
    ''' resets and cascades still reach them. With no block, only the base deletion runs.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)

        Dim LayoutBlock As VeltaNoLayoutBlock
        Dim ParentLayoutBlock As VeltaNoLayoutBlock
        Dim WorkObject As VeltaNoWorkObject
        Dim Lia As VeltaNoLayoutInstance

        LayoutBlock = InstanceOf
        ParentLayoutBlock = Me.ParentLayoutBlock


        If LayoutBlock Is Nothing = False Then
            WorkObject = InstanceOf.ParentWorkObject

            'Delete all the recursive Layout instances (when duplicating, the newly copied layout instances are deleted and recreated during the paste sequence
            'the original one must keep their sub layout instnaces)
            If DeleteFromCutOperation = False Then
                ' Child instances are deleted only when the block and its work object are still
                ' valid. The children are copied into a new dictionary first, so deleting them
                ' does not change the collection being walked. Each child is deleted with
                ' DeleteFromCutOperation False, so the cascade repeats at every nesting level.
                If InstanceOf.IsValid(False, False) _
                AndAlso LayoutBlock.ParentWorkObject IsNot Nothing _
                AndAlso LayoutBlock.ParentWorkObject.IsValid(False, False) Then
                    Dim LiCol As New VeltaNoDictionary(InstanceOf.ChildrenLayoutInstances)
                    For Each Lia In LiCol.List
                        Lia.DeleteObject(True, False, False, False)
                    Next
                End If
            End If


            ' The base always receives DeleteFromCutOperation False, whatever value this call was
            ' given.
            MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)


            'reset cash for children of the parent layout block and parent work objects, then reset cash of the relate territory and wire *****************NOTE: delete both the parent workobject and the interzone wire in the territory
            'this opération is necessary ni the reset cash of the entire cash for all children
            ParentLayoutBlock.ResetCashedValues(True)
            ' The work object is reset only if the block had one; the block itself is reset in
            ' every case.
            If WorkObject IsNot Nothing Then
                WorkObject.ResetCashedValues(True)
            End If
            LayoutBlock.ResetCashedValues(True)

            'Delete the wire duct or rail 

            If DeleteFromCutOperation = False Then
                ' When this is not a cut, a work object that is a rail or a wire duct is deleted
                ' along with the instance.
                Dim Rail As VeltaNoRail = TryCast(WorkObject, VeltaNoRail)
                If Rail Is Nothing = False Then
                    Rail.DeleteObject(True, False, False, False)
                End If
                Dim WireDuct As VeltaNoWireDuct = TryCast(WorkObject, VeltaNoWireDuct)
                If WireDuct Is Nothing = False Then
                    WireDuct.DeleteObject(True, False, False, False)
                End If
            End If

            'Delete the layout block / instance of
            If DeleteFromCutOperation = False Then
                ' The top-most component goes only when the block and its work object are still
                ' valid and the work object is not represented graphically. The block's own
                ' validity is checked again here because the earlier deletions may have removed
                ' it.
                If LayoutBlock.IsValid(False, False) AndAlso _
                    LayoutBlock.ParentWorkObject IsNot Nothing _
                    AndAlso LayoutBlock.ParentWorkObject.IsValid(False, False) _
                    AndAlso LayoutBlock.ParentWorkObject.IsRepresentedGraphically = False Then
                    If LayoutBlock.ParentWorkObject.TopMostComponent Is Nothing = False Then
                        LayoutBlock.ParentWorkObject.TopMostComponent.DeleteObject(True, True, False, False)
                    End If
                End If
            End If
        Else
            MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Picks the instance type from the instanced work object's class setting "Stretchable". Only
    ''' the value cstVeltaNoTRUE gives a VeltaNoStretchableLayoutInstance, with class name
    ''' "Stretchable Layout instance". Nothing is returned when the block or its work object is
    ''' missing, or when anything throws, constructors included.
    ''' </summary>
    Public Shared Function GetLayoutInstance(ByVal ParentLayoutBlock As VeltaNoLayoutBlock, ByVal InstancedLayoutBlock As VeltaNoLayoutBlock, ByVal ReferencePosition As System.Drawing.Point, ByVal GraphicalContext As VeltaNoDictionary) As VeltaNoLayoutInstance
        Try
            If InstancedLayoutBlock Is Nothing OrElse InstancedLayoutBlock.ParentWorkObject Is Nothing Then
                Return Nothing
            End If
            Dim StretchableSetting As VeltaNoSetting = InstancedLayoutBlock.ParentWorkObject.Class.GetOverloadedSettingByName("Stretchable")
            ' A missing Stretchable setting, or any value but cstVeltaNoTRUE, gives an ordinary
            ' instance.
            Select Case StretchableSetting Is Nothing = True
                Case True
                    Return New VeltaNoLayoutInstance(ParentLayoutBlock, InstancedLayoutBlock, ReferencePosition, "Layout instance", False, False, False, GraphicalContext)
                Case Else
                    If StretchableSetting.Value(True) = cstVeltaNoTRUE Then
                        Return New VeltaNoStretchableLayoutInstance(ParentLayoutBlock, InstancedLayoutBlock, ReferencePosition, "Stretchable Layout instance", False, False, False, GraphicalContext)
                    Else
                        'por default un layout instance ordinary
                        Return New VeltaNoLayoutInstance(ParentLayoutBlock, InstancedLayoutBlock, ReferencePosition, "Layout instance", False, False, False, GraphicalContext)
                    End If
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Derived types can override this to change the angle used by HitTest and Draw; here it is the
    ''' plain context angle.
    ''' </summary>
    Public Overridable Function GetPertinentAngle(ByVal GraphicalContext As VeltaNoDictionary) As Integer
        Return GetContextAngle(GraphicalContext, False, False)
    End Function

#End Region

#Region "Exploration f((((:"
    ''' <summary>
    ''' PropertyName is ignored; the block's work object is explored with an empty name. Nothing
    ''' happens when it is unlinked.
    ''' </summary>
    Public Overrides Sub Explore(Optional ByVal PropertyName As String = "")
        If InstanceOf IsNot Nothing AndAlso InstanceOf.ParentWorkObject IsNot Nothing Then
            InstanceOf.ParentWorkObject.Explore("")
        End If
    End Sub

#End Region

#Region "Ribbon management"
    ''' <summary>
    ''' Creates a template when none is given, lets the base fill it, then adds two large justify
    ''' buttons when the block sits on a rail. The buttons call the rail's SetRailJustifyLeft and
    ''' SetRailJustifyRight, and the rail sets their statuses.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)


        If InstanceOf IsNot Nothing AndAlso InstanceOf.ParentRail IsNot Nothing Then
            Dim Tab1 As VeltaNoRibbonTab
            Dim Sect1 As VeltaNoRibbonTabSection
            Dim Item1 As VeltaNoRibbonItem
            Dim Item2 As VeltaNoRibbonItem

            Tab1 = UIMenuAndRibbonTemplate.GetOrCreateTab("Layout tools")
            Sect1 = Tab1.GetOrCreateSection("Rail tools", "")


            Item1 = Sect1.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RailJustifyLeft", VeltaNoRibbonItem.Sizes.Large, "Left justify", InstanceOf.ParentRail, "SetRailJustifyLeft", True, True, Nothing, False, "")
            Item2 = Sect1.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RailJustifyRight", VeltaNoRibbonItem.Sizes.Large, "Right justify", InstanceOf.ParentRail, "SetRailJustifyRight", True, True, Nothing, False, "")

            InstanceOf.ParentRail.SetJustificationRibbonItemsStatuses(Item1, Item2)

        End If

        Return UIMenuAndRibbonTemplate
    End Function
#End Region

#Region "Navigation"
    ''' <summary>
    ''' Navigation goes to the block's work object, so InstanceOf and its ParentWorkObject must both
    ''' be set.
    ''' </summary>
    Public Overrides Sub Navigate(Optional ByVal SourceBlock As VeltaNoGraphicalElement = Nothing)
        InstanceOf.ParentWorkObject.Navigate(SourceBlock)
    End Sub
    ''' <summary>
    ''' Gives an empty dictionary when the instance has no block or no work object.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            If InstanceOf Is Nothing OrElse InstanceOf.ParentWorkObject Is Nothing Then
                Return New VeltaNoDictionary
            Else
                Return InstanceOf.ParentWorkObject.NavigationObjects
            End If
        End Get
    End Property
#End Region

#Region "Determine if the instance is a few level descendant of another layout block (needed to hack the Move method below)"
    ''' <summary>
    ''' Builds a depth-first list of this instance and every nested instance, threading one
    ''' dictionary through the recursion. For example, if A's block holds B and C, and B's block
    ''' holds D, the list is A, B, D, C. An unlinked instance is not added and returns its input
    ''' unchanged, possibly Nothing. Every entry therefore has a non-Nothing InstanceOf.
    ''' </summary>
    Public Function GetLayoutDescendency(Optional ByVal ExistingLayoutInstances As VeltaNoDictionary = Nothing) As VeltaNoDictionary

        If InstanceOf Is Nothing Then
            Return ExistingLayoutInstances
        End If

        If ExistingLayoutInstances Is Nothing Then
            ExistingLayoutInstances = New VeltaNoDictionary
        End If

        ExistingLayoutInstances.Add(Me, "")

        'loop for each instance of children
        For Each LayoutInstance As VeltaNoLayoutInstance In InstanceOf.ChildrenLayoutInstances.List
            ExistingLayoutInstances = LayoutInstance.GetLayoutDescendency(ExistingLayoutInstances)
        Next

        Return ExistingLayoutInstances
    End Function

#End Region

#Region "Ensuring the instance located in is the rack located in of the parent layout block + adjust parenting (Only put in place to fix parented layout instance structures for file 1012111.17172 v331"
    Public Sub EnsureProperLocatedInValue()

        ' Each nested instance's work object is moved to the top-most location of this instance's
        ' parent block. Any exception stops the loop, and relocations already done stay in place.
        Try

            'step 1:  Gets the descendency of the instance


            Dim LayoutInstances As VeltaNoDictionary = GetLayoutDescendency(Nothing)

            'step 2:  adjust all instances

            For Each LayInst As VeltaNoLayoutInstance In LayoutInstances.List
                ' The first case that matches ends the check. The first three depend only on this
                ' instance's parent block, so when one of them fails, no instance is moved.
                Select Case True
                    Case ParentLayoutBlock Is Nothing
                        Exit Select
                    Case ParentLayoutBlock.LocatedIn(False) Is Nothing
                        Exit Select
                    Case ParentLayoutBlock.LocatedIn(False).TopMostLocation Is Nothing
                        Exit Select
                    ' Is compares identity, so a block already under the same top-most location
                    ' object is left alone.
                    Case LayInst.InstanceOf.LocatedIn(False) IsNot Nothing AndAlso LayInst.InstanceOf.LocatedIn(False).TopMostLocation Is ParentLayoutBlock.LocatedIn(False).TopMostLocation
                        Exit Select
                    Case LayInst.InstanceOf.ParentWorkObject Is Nothing
                        Exit Select
                    ' Reached only when the parent block has a top-most location, the nested
                    ' block's location differs from it or is missing, and the block has a work
                    ' object.
                    Case Else
                        'SetProper rack relocation in by relocating the probably underlying graphical layer setup from the system started new project
                        '     This operation does not impact the objects in a client project (they are all linked to a connecting component)
                        LayInst.InstanceOf.ParentWorkObject.Locate(ParentLayoutBlock.LocatedIn(False).TopMostLocation)

                End Select
            Next
        Catch ex As Exception
            'do nothing
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' After the base upgrade, an instance whose link no longer leads to a block is removed through
    ''' DeleteFromLoad.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        If InstanceOf Is Nothing Then
            DeleteFromLoad()
        End If
    End Sub

    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As System.Drawing.Point, ByVal ZoomRatio As Single, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)

        Dim ViewerState As Integer = 1
        Dim Res As Integer


        'Vérification de DrawBalloon 
        Res = Session.GetViewerStatusForFunctionCall("LayoutElement", True, ViewerState)
        ' Uses the same viewer check as the constructor; a refusal means the instance does not
        ' move.
        If Res > -1 Then
            Exit Sub
        End If

        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)

    End Sub
    ''' <summary>
    ''' The base answer is used first. Failing that, the block is asked, and Me is inserted at index
    ''' 0 so the returned path starts at this instance. Nothing is returned when neither finds the
    ''' element.
    ''' </summary>
    Public Overrides Function GetGraphicalContextForSubElement(ByVal SubElement As ElviNo.VeltaNoGraphicalObject) As ElviNo.VeltaNoDictionary
        Dim GraphicContext As VeltaNoDictionary = MyBase.GetGraphicalContextForSubElement(SubElement)

        If GraphicContext Is Nothing Then
            If InstanceOf Is Nothing = False Then
                GraphicContext = InstanceOf.GetGraphicalContextForSubElement(SubElement)
                If GraphicContext Is Nothing = False Then
                    GraphicContext.Insert(0, Me, "")
                    Return GraphicContext
                End If
            End If
        Else
            Return GraphicContext
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Rotates by the negative of the instance angle. For example, an angle of 90 rotates the point
    ''' by -90.
    ''' </summary>
    Public Overridable Function GetUnRotatedPoint(ByVal SourcePoint As System.Drawing.Point) As System.Drawing.Point
        Return RotatePoint(SourcePoint, 0 - Me.Angle(Nothing))
    End Function
    ''' <summary>
    ''' Moves each given instance into this instance's block while keeping it in the same place.
    ''' Both positions come from contexts in ContextLayout, and the container position is read once
    ''' before the loop. An exception stops the loop silently, and the moves already done remain.
    ''' </summary>
    Public Sub AddAsSubInstance(ByVal ContextLayout As VeltaNoLayoutBlock, ByVal SubInstancesToAdd As VeltaNoDictionary, Optional ByVal EnforcedParent As Boolean = False)
        Dim ContainerLayoutInstanceContext As VeltaNoDictionary = ContextLayout.GetGraphicalContextForSubElement(Me)
        Dim ContainerLayoutInstanceStorePosition As System.Drawing.Point = GetContextPosition(ContainerLayoutInstanceContext, False, 0)
        Try
            'create the new subinstances
            For Each SourceSubInstance As VeltaNoLayoutInstance In SubInstancesToAdd.List
                Dim SubInstanceContext As VeltaNoDictionary = ContextLayout.GetGraphicalContextForSubElement(SourceSubInstance)
                Dim SubInstanceStorePosition As System.Drawing.Point = SourceSubInstance.GetContextPosition(SubInstanceContext, False, 0)
                Dim SourceLayoutBlock As VeltaNoLayoutBlock = SourceSubInstance.InstanceOf
                ' The new position is relative to the container. For example, a container at
                ' (100,50) and a sub-instance at (130,80) give (30,30).
                Dim NewStoredPosition As New System.Drawing.Point(SubInstanceStorePosition.X - ContainerLayoutInstanceStorePosition.X, _
                                                                  SubInstanceStorePosition.Y - ContainerLayoutInstanceStorePosition.Y)
                ' The clone is made for the new parent block and added there before the source is
                ' deleted.
                Dim SubInstance As VeltaNoLayoutInstance = CType(SourceSubInstance.GetClonedObjectForMoveOverDifferentLayoutParent(InstanceOf), VeltaNoLayoutInstance)
                InstanceOf.AddClonedObjectAsChild(SubInstance, Nothing, Nothing, False)
                ' The source is deleted with DeleteFromCutOperation True, so its block and work
                ' object survive for the clone.
                SourceSubInstance.DeleteObject(True, True, False, True)
                SubInstance.StoredPosition = NewStoredPosition
                ' EnforcedParent is written after the position, through the property setter, which
                ' stores it only when it changes.
                SubInstance.EnforcedParent = EnforcedParent
            Next
        Catch ex As Exception

        End Try
    End Sub
    Public Sub UnlinkSubInstance(ByVal ContextLayout As VeltaNoLayoutBlock, ByVal SubInstance As VeltaNoLayoutInstance)
        ' Acts only on sub-instances whose parent is this instance's block; it clears their
        ' EnforcedParent flag and does not move them.
        If SubInstance.Parent(False) Is InstanceOf = False Then
            Exit Sub
        End If
        If SubInstance.EnforcedParent = True Then
            SubInstance.EnforcedParent = False
        End If
    End Sub
    ''' <summary>
    ''' Attaching to a parent link through the base always leaves EnforcedParent False.
    ''' </summary>
    Public Overrides Sub LinkToParentLink(ByVal Link As VeltaNoCompositionLink)
        MyBase.LinkToParentLink(Link)
        EnforcedParent = False
    End Sub
    ''' <summary>
    ''' An unlinked or non-printable instance adds nothing and returns the given list unchanged,
    ''' possibly Nothing. Otherwise the block exports in the context extended by the block.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        If InstanceOf Is Nothing Then
            Return AlreadyExportedObjects
        End If
        If Printable = False Then
            Return AlreadyExportedObjects
        End If
        Dim NewContext As VeltaNoDictionary
        NewContext = New VeltaNoDictionary(GraphicalContext)
        NewContext.Add(InstanceOf, "")
        Return InstanceOf.GetExportedObjectsFromInstance(NewContext, AlreadyExportedObjects, False)
    End Function
#Region "Border manipulation"

    ''' <summary>
    ''' Gives the extreme coordinate in one direction over this instance and, recursively, all its
    ''' nested instances. Right and Up take the largest value, Left and Down the smallest. For
    ''' example, Right with X = 100, width 40 and XOffSet 10 gives 130, and a child reporting 150
    ''' raises it to 150. Unlinked instances and exceptions give 0.
    ''' </summary>
    Public Function GetFarthestBorder(ByVal Direction As BorderDirections, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As Integer

        Dim Borders As Integer

        Try
            If InstanceOf Is Nothing Then
                Return 0
            End If
            ' Without a context, the path [parent block, Me] is used, so positions are in the
            ' parent block's frame.
            If GraphicalContext Is Nothing Then
                GraphicalContext = New VeltaNoDictionary
                GraphicalContext.Add(ParentLayoutBlock, "")
                GraphicalContext.Add(Me, "")
            End If

            Dim ArePosition As Point = GetContextPosition(GraphicalContext, False, 0)

            Select Case Direction
                Case BorderDirections.Right
                    Borders = ArePosition.X + DisplayedArea.Width - InstanceOf.XOffSet
                    ' Each child is measured in the context extended by the block and the child,
                    ' so its border is in the same frame as this one.
                    For Each LayInst As VeltaNoLayoutInstance In InstanceOf.ChildrenLayoutInstances.List
                        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
                        NewContext.Add(InstanceOf, "")
                        NewContext.Add(LayInst, "")
                        Dim OtherBorder As Integer = LayInst.GetFarthestBorder(Direction, NewContext)
                        If Borders < OtherBorder Then
                            Borders = OtherBorder
                        End If
                    Next
                Case BorderDirections.Left
                    Borders = ArePosition.X - InstanceOf.XOffSet
                    For Each LayInst As VeltaNoLayoutInstance In InstanceOf.ChildrenLayoutInstances.List
                        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
                        NewContext.Add(InstanceOf, "")
                        NewContext.Add(LayInst, "")
                        Dim OtherBorder As Integer = LayInst.GetFarthestBorder(Direction, NewContext)
                        If Borders > OtherBorder Then
                            Borders = OtherBorder
                        End If
                    Next
                Case BorderDirections.Up
                    Borders = ArePosition.Y + DisplayedArea.Height - InstanceOf.YOffSet
                    For Each LayInst As VeltaNoLayoutInstance In InstanceOf.ChildrenLayoutInstances.List
                        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
                        NewContext.Add(InstanceOf, "")
                        NewContext.Add(LayInst, "")
                        Dim OtherBorder As Integer = LayInst.GetFarthestBorder(Direction, NewContext)
                        If Borders < OtherBorder Then
                            Borders = OtherBorder
                        End If
                    Next
                Case BorderDirections.Down
                    Borders = ArePosition.Y - InstanceOf.YOffSet
                    For Each LayInst As VeltaNoLayoutInstance In InstanceOf.ChildrenLayoutInstances.List
                        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
                        NewContext.Add(InstanceOf, "")
                        NewContext.Add(LayInst, "")
                        Dim OtherBorder As Integer = LayInst.GetFarthestBorder(Direction, NewContext)
                        If Borders > OtherBorder Then
                            Borders = OtherBorder
                        End If
                    Next

            End Select

            Return Borders

        Catch ex As Exception
            Return 0
        End Try

    End Function

#End Region

#Region "Propagate Snap Axi"
    ''' <summary>
    ''' Snap axes come entirely from the block, collected in the context extended by the block;
    ''' nothing is collected when unlinked.
    ''' </summary>
    Public Overrides Sub CollectSnapAxis(ByRef SnapAxisCollector As VeltaNoSnapAxisCollector, ByVal GraphicalContext As VeltaNoDictionary)

        If InstanceOf Is Nothing Then
            Exit Sub
        End If

        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
        NewContext.Add(InstanceOf, "")
        InstanceOf.CollectSnapAxis(SnapAxisCollector, NewContext)
    End Sub
    ''' <summary>
    ''' Gives a new empty list when unlinked, so callers always get a list.
    ''' </summary>
    Public Overrides Function SetSnapAxis(ByVal GraphicalContext As VeltaNoDictionary) As System.Collections.Generic.List(Of VeltaNoSnapAxis)
        If InstanceOf Is Nothing Then
            Return New List(Of VeltaNoSnapAxis)
        End If
        Dim NewContext As New VeltaNoDictionary(GraphicalContext)
        NewContext.Add(InstanceOf, "")
        Return InstanceOf.SetSnapAxis(NewContext)
    End Function
#End Region

#Region "Get DisplayedLabel (first level display label)"
    ''' <summary>
    ''' Same as DisplayedLabel(False), which is the block's label whenever a block is linked.
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel(False)
    End Function
#End Region

End Class
