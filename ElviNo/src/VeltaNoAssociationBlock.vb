' Draws an association block as the outline of a rectangle, or a single line when flat, stretched
' between the block's own position and one construction point, and uses it to tie work objects
' together. The block is linked through a "Represents" link to a work object picked in an explorer
' dialog. The work blocks whose positions fall inside its area are then linked to that object
' under a cardinality rule and direction read from the block's class properties. Drawing, hit
' testing, containment tests and export all start from one lazily cached local path and transform
' it by context angle, position, scale and margin offset. Most derived values are cached in
' private fields. The reset and children/link-cache overrides clear them, so getters rebuild them
' on the next read after any structural or link change.
Imports RalraRia

Partial Public Class VeltaNoAssociationBlock
    Inherits VeltaNoGraphicalBlock

    ''' <summary>
    ''' Blank construction only hands the flag to the base; every cache field starts empty and is
    ''' filled on first read.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' The base always receives True as its last argument whatever FromDerivedClass says. The
    ''' parent notification is raised by this constructor itself, only when FromDerivedClass is
    ''' False, and only after the rectangle check and construction point creation have succeeded.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As Generic.List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Connection", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True)

        'Check that the text creation is compatible with the CreateWordBlock logic
        If AreCreationSubObjectsCompatibleWithAssociationBlock(SubObjects) = False Then Me._CreationError = True : Exit Sub
        ' The construction point is placed at the relative coordinates of the rectangle child's
        ' Point1. It goes straight into _CashedPoint1, so the Point1 getter returns it without
        ' searching ConstructionPoints until the caches are reset.
        Me._CashedPoint1 = New VeltaNoConstructionPoint(Me, "Construction Point", Me.RectangleObject.Point1.RelativeX, Me.RectangleObject.Point1.RelativeY, True, False, False)

        ' With FromDerivedClass True, no ObjectChildAdded notification comes from here.
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    ''' <summary>
    ''' Returns True as soon as one element of SubObjects is a rectangle; other element types are
    ''' allowed alongside it. An empty list, or one without rectangles, shows the cancellation
    ''' message and returns False.
    ''' </summary>
    Private Function AreCreationSubObjectsCompatibleWithAssociationBlock(ByVal SubObjects As Generic.List(Of VeltaNoGraphicalObject)) As Boolean
        Dim newRectangleObject As VeltaNoRectangleObject = Nothing
        For Each graphicalObject As VeltaNoGraphicalObject In SubObjects
            newRectangleObject = TryCast(graphicalObject, VeltaNoRectangleObject)
            ' The loop must stop at the first rectangle, because TryCast yields Nothing for every
            ' later non-rectangle element and would overwrite the match, turning a valid list into
            ' a failure.
            If newRectangleObject Is Nothing = False Then Exit For
        Next

        If newRectangleObject Is Nothing Then
            VeltaNoGlobalStuff.Session.ShowMessage("One rectangle object must be used to create an association block." & vbCrLf & vbCrLf & "Connection creation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return False
        End If

        Return True
    End Function

#Region "Declarations"
    ''' <summary>
    ''' Finds the first rectangle among the graphical children and keeps it until a reset. When
    ''' there is none, the field stays Nothing and the search runs again on every read.
    ''' AddObjectToChildrenCashes can replace the cached value with a newly added rectangle, and
    ''' RemoveObjectFromChildrenCashes clears it when that rectangle leaves.
    ''' </summary>
    Public ReadOnly Property RectangleObject As VeltaNoRectangleObject
        Get
            If Me._CashedRectangleObject Is Nothing Then
                For Each drawingObject As VeltaNoBaseObject In Me.ChildrenGraphicalObjects.List
                    Me._CashedRectangleObject = TryCast(drawingObject, VeltaNoRectangleObject)
                    ' Stops on the first match for the same reason as the creation check: a later
                    ' TryCast would reset the field to Nothing.
                    If Me._CashedRectangleObject Is Nothing = False Then Exit For
                Next

            End If
            Return Me._CashedRectangleObject
        End Get
    End Property
    Private _CashedRectangleObject As VeltaNoRectangleObject
    ''' <summary>
    ''' When not cached, takes the entry at index 1 of ConstructionPoints, the second one, and only
    ''' when the count is above 1. With a single construction point, the getter returns Nothing and
    ''' keeps looking on each read.
    ''' </summary>
    Public ReadOnly Property Point1 As VeltaNoConstructionPoint
        Get
            If Me._CashedPoint1 Is Nothing Then
                If Me.ConstructionPoints.Count > 1 Then
                    Me._CashedPoint1 = CType(Me.ConstructionPoints.List(1), VeltaNoConstructionPoint)
                End If
            End If
            Return Me._CashedPoint1
        End Get
    End Property
    Private _CashedPoint1 As VeltaNoConstructionPoint

    ''' <summary>
    ''' Tests in three stages and returns the first hit: sub-selectable children other than the
    ''' rectangle, then construction points, then the block outline. Context is ByRef and is
    ''' replaced by the extended context only when a child or construction point is hit. A hit on
    ''' the outline returns Me with the caller's context unchanged.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional SourceScale As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        'If the block is being hit tested because of a construction point move, the parent object won't be the same,
        'thus the whole block must be tested
        Dim contextParentElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        ' Without construction points there is no Point1, and GetBlockPath would return Nothing,
        ' so nothing can be hit.
        If Me.ConstructionPoints.Count = 0 Then Return Nothing

        Dim HitTestResult As VeltaNoGraphicalElement = Nothing

        If (Me Is contextParentElement) = False Then
            If SurfaceTest = False Then
                ' Children are walked from last to first. Draw paints them in list order, so the
                ' one painted on top is the first to claim the click.
                For myIndex As Integer = Me.ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                    Dim graphicalObject As VeltaNoGraphicalObject = DirectCast(Me.ChildrenGraphicalObjects.List(myIndex), VeltaNoGraphicalObject)
                    If graphicalObject.SubSelectable = True Then
                        ' The rectangle child is skipped because its shape is tested through the
                        ' block path in the last stage.
                        If (graphicalObject Is Me.RectangleObject) = False Then
                            ' A fresh context copying the caller's plus the child is built for
                            ' each try, so a miss leaves Context as it was.
                            Dim NewContext As New VeltaNoDictionary(Context)
                            NewContext.Add(graphicalObject, "")
                            HitTestResult = graphicalObject.HitTest(NewContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
                            If HitTestResult Is Nothing = False Then
                                Context = NewContext
                                Return HitTestResult
                            End If
                        End If
                    End If
                Next
            End If
        End If

        For Each graphicalObject As VeltaNoConstructionPoint In Me.ConstructionPoints.List
            Dim NewContext As New VeltaNoDictionary(Context)
            NewContext.Add(graphicalObject, "")
            ' Construction points are always tested with ConsiderScale True, no surface test,
            ' scale 1 and no source position, whatever the caller passed.
            HitTestResult = graphicalObject.HitTest(NewContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, True, False, 1, False, Nothing, MarginOffSet)
            If HitTestResult Is Nothing = False Then
                Context = NewContext
                Return HitTestResult
            End If
        Next

        Dim oldContextAngle As Integer = Me.GetContextAngle(Context)
        Dim oldContextPosition As Point = Me.GetContextPosition(Context)

        Dim oldScale As Single = 1.0
        Me.GetScaleFactors(Context, ZoomRatio, ConsiderScale:=ConsiderScale, Scale:=oldScale)
        ' The cached path is cloned so that scaling, rotating and the Dispose below act on a copy,
        ' not on _CashedBlockPath.
        Dim oldPath As Drawing2D.GraphicsPath = Me.GetScaledAndTranslatedPath(CType(Me.BlockPath.Clone, Drawing2D.GraphicsPath), oldScale, ZoomRatio, oldContextAngle, oldContextPosition)

        ' The offset factor is the zoom times the scale of the first element in the context, which
        ' is the context's root element.
        oldPath = GetPathOffSetted(oldPath, ZoomRatio * contextParentElement.Scale, MarginOffSet)

        ' The highlighted pen is cloned so that widening it for the test does not change the pen
        ' the rectangle object hands out for drawing.
        Dim thickPen As Pen = CType(Me.RectangleObject.HighlightedPen(ZoomRatio).Clone, Pen)

        ' A thin line gets a 10-unit hit band. Example: a rectangle pen of width 2 gives a clone
        ' widened to 10, so a click up to about 5 units either side of the line hits. At width 10
        ' or more, the highlighted pen keeps its own width.
        If Me.RectangleObject.Pen(1, Nothing).Width < 10 Then thickPen.Width = 10

        ' Only the outline counts: IsOutlineVisible ignores the interior, so a click in the middle
        ' of the rectangle does not hit the block.
        If oldPath.IsOutlineVisible(AbsoluteMousePosition, thickPen, GraphicalDisplayGraphics) = True Then HitTestResult = Me

        thickPen.Dispose()
        oldPath.Dispose()

        Return HitTestResult
    End Function
    ''' <summary>
    ''' Unlike HitTest, this asks whether the point lies in the filled area of the path (IsVisible),
    ''' interior included. The path is rotated by the combined angles of the natural context and
    ''' placed at the position relative to RootGraphicalElement. GetWorkBlocksWithinArea relies on
    ''' it to decide which work blocks the block covers.
    ''' </summary>
    Public Function Contains(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal SourcePoint As Point) As Boolean
        Dim oldResult As Boolean = False

        Dim oldCombinedAngles As Integer = Me.GetCombinedAngles(Me.GetNaturalGraphicalContext)
        Dim oldPosition As Point = Me.GetContextPosition(RootGraphicalElement)


        Dim oldParentsScaleX As Single
        Dim oldParentsScaleY As Single
        ' Scales come from the parent's combined X and Y scales. Without a parent graphical
        ' element both are 1, leaving the path unscaled.
        If Me.ParentGraphicalElement Is Nothing = False Then
            oldParentsScaleX = Me.ParentGraphicalElement.GetCombinedScalesEx(False)
            oldParentsScaleY = Me.ParentGraphicalElement.GetCombinedScalesEx(True)
        Else
            oldParentsScaleX = 1
            oldParentsScaleY = 1
        End If


        Dim oldPath As Drawing2D.GraphicsPath = Me.GetScaledAndTranslatedPath(CType(Me.BlockPath.Clone, Drawing2D.GraphicsPath), oldParentsScaleX, oldParentsScaleY, oldCombinedAngles, oldPosition)

        ' The margin offset is applied only when the root passed in is the block's top-level
        ' element, so positions measured against an inner root are compared without it.
        If Me.TopLevelParentGraphicalElement Is RootGraphicalElement Then oldPath = GetPathOffSetted(oldPath)

        If oldPath.IsVisible(SourcePoint) = True Then oldResult = True

        oldPath.Dispose()

        Return oldResult
    End Function
    ''' <summary>
    ''' The ZoomRatio only matters on the first read after a reset, when the path is built; every
    ''' caller in this class reads it with the default of 1. Callers clone it before transforming,
    ''' and the reset methods dispose it.
    ''' </summary>
    Private ReadOnly Property BlockPath(Optional ByVal ZoomRatio As Single = 1) As Drawing2D.GraphicsPath
        Get
            If Me._CashedBlockPath Is Nothing Then

                Me._CashedBlockPath = Me.GetBlockPath(ZoomRatio)

            End If
            Return Me._CashedBlockPath
        End Get
    End Property
    Private _CashedBlockPath As Drawing2D.GraphicsPath

    ''' <summary>
    ''' A separate flag marks the lookup as done, because Nothing is a valid cached answer when
    ''' there is no text child; without the flag, a block without text would rescan its children on
    ''' every read.
    ''' </summary>
    Private ReadOnly Property BlockText As VeltaNoTextObject
        Get
            If Me._BlockTextCashed = False Then
                'Get the textObject if any
                Me._CashedBlockText = Nothing
                For Each drawingObject As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
                    Me._CashedBlockText = TryCast(drawingObject, VeltaNoTextObject)
                    If Me._CashedBlockText Is Nothing = False Then Exit For
                Next
                Me._BlockTextCashed = True
            End If
            Return Me._CashedBlockText
        End Get
    End Property
    Dim _BlockTextCashed As Boolean = False
    Dim _CashedBlockText As VeltaNoTextObject

    Private ReadOnly Property BackGroundColor(ByVal BackColor As Color) As Color
        Get
            If Me._CashedBackGroundColor.IsEmpty = True Then Me._CashedBackGroundColor = BackColor
            Return Me._CashedBackGroundColor
        End Get
    End Property
    Private _CashedBackGroundColor As Color
    Private ReadOnly Property BackGroundBrush(ByVal BackColor As Color) As SolidBrush
        Get
            If Me._CashedBackGroundBrush Is Nothing Then Me._CashedBackGroundBrush = New SolidBrush(Me.BackGroundColor(BackColor))
            Return Me._CashedBackGroundBrush
        End Get
    End Property
    Private _CashedBackGroundBrush As SolidBrush

    ''' <summary>
    ''' The cache is keyed on the "Work object class" property definition, not on the class itself.
    ''' A Nothing result therefore stays cached until ResetCashedValues or UpdateCashedProperty
    ''' clears the definition. The property value is taken as a hierarchical path and resolved
    ''' through the session; anything that is not a VeltaNoClass gives Nothing.
    ''' </summary>
    Public ReadOnly Property WorkObjectClass As VeltaNoClass
        Get
            If Me._CashedWorkObjectClassPropertyDefinition Is Nothing Then
                Me._CashedWorkObjectClassPropertyDefinition = Me.Class("Work object class")
                Me._CashedWorkObjectClass = TryCast(Me.Session.GetObjectByHierarchicalPath(Me._CashedWorkObjectClassPropertyDefinition.GetValue(Me)), VeltaNoClass)
            End If

            Return Me._CashedWorkObjectClass
        End Get
    End Property
    Private _CashedWorkObjectClassPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedWorkObjectClass As VeltaNoClass
    ''' <summary>
    ''' Reads the first object returned by GetWorkObject. A Nothing result is not cached, so the
    ''' links are queried again on each read until one exists. AddToLinkCash, RemoveFromLinkCash and
    ''' ResetCashedValues clear the cached object whenever links change.
    ''' </summary>
    Public Property RepresentedWorkObject As VeltaNoWorkObject
        Get
            'Get the Work object via the link
            If Me._RepresentedWorkObject Is Nothing Then
                Dim foundObjects As Generic.List(Of VeltaNoObject) = Me.GetWorkObject
                If foundObjects.Count > 0 Then Me._RepresentedWorkObject = TryCast(foundObjects(0), VeltaNoWorkObject)
            End If

            Return Me._RepresentedWorkObject
        End Get
        Set(ByVal Value As VeltaNoWorkObject)
            ' Setting the current value does nothing. Setting Nothing deletes every link that
            ' GetLinksWithObject returns for the current object, with direction NONE and an empty
            ' name. Any other value goes to LinkWithWorkObject, which skips the explorer dialog
            ' and the class check when given an object.
            If (Value Is Me.RepresentedWorkObject) = True Then Return
            If Value Is Nothing = True Then
                'Unlink Work object from block

                For Each linkToUnlink As VeltaNoRelationalLink In Me.GetLinksWithObject(Me.RepresentedWorkObject, VeltaNoRelationalLink.LinkDirections.NONE, "").List
                    linkToUnlink.DeleteObject(True)
                Next

            Else
                Me.LinkWithWorkObject(Value, True)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Resolves the "Cardinality Rule" property value as a hierarchical path and keeps the rule's
    ''' name, or an empty string when it does not resolve to a cardinality rule. UpdateAssociations
    ''' treats the empty string as "no associations to maintain".
    ''' </summary>
    Private ReadOnly Property CardinalityRuleName As String
        Get
            If Me._CardinalityRuleNameCashed = False Then
                Me._CashedCardinalityRuleName = ""
                Dim cardinalityRule As VeltaNoCardinalityRule = TryCast(Me.Session.GetObjectByHierarchicalPath(Me.Class("Cardinality Rule").GetValue(Me)), VeltaNoCardinalityRule)
                If cardinalityRule Is Nothing = False Then Me._CashedCardinalityRuleName = cardinalityRule.Name
                Me._CardinalityRuleNameCashed = True
            End If
            Return Me._CashedCardinalityRuleName
        End Get
    End Property
    Dim _CardinalityRuleNameCashed As Boolean = False
    Dim _CashedCardinalityRuleName As String

    ''' <summary>
    ''' Maps the "Link direction" property text to the link enum by exact, case-sensitive match.
    ''' Only "TO" and "FROM" are recognised; "to", an empty value or any other text all give NONE.
    ''' The mapping is cached until the property definition field is cleared.
    ''' </summary>
    Private ReadOnly Property LinkDirection As VeltaNoRelationalLink.LinkDirections
        Get
            If Me._CashedLinkDirectionPropertyDefintion Is Nothing Then
                Me._CashedLinkDirectionPropertyDefintion = Me.Class("Link direction")
                Dim linkDirectionUImode As String = Me._CashedLinkDirectionPropertyDefintion.GetValue(Me)

                Select Case linkDirectionUImode
                    Case "TO" : Me._CashedLinkDirection = VeltaNoRelationalLink.LinkDirections.TO
                    Case "FROM" : Me._CashedLinkDirection = VeltaNoRelationalLink.LinkDirections.FROM
                    Case Else : Me._CashedLinkDirection = VeltaNoRelationalLink.LinkDirections.NONE
                End Select
            End If

            Return Me._CashedLinkDirection
        End Get
    End Property
    Private _CashedLinkDirectionPropertyDefintion As VeltaNoPropertyDefinition = Nothing
    Dim _CashedLinkDirection As VeltaNoRelationalLink.LinkDirections

    ''' <summary>
    ''' Uses the "Selection query" property value as a key into the root work object's explorer
    ''' queries. The result is Nothing when no query has that key, and LinkWithWorkObject then hands
    ''' Nothing to the explorer.
    ''' </summary>
    Private ReadOnly Property SelectionQuery As VeltaNoExplorerQuery
        Get
            If Me._CashedSelectionQueryPropertyDefinition Is Nothing Then
                Me._CashedSelectionQuery = Nothing
                Me._CashedSelectionQueryPropertyDefinition = Me.Class("Selection query")

                Dim RootWorkObjectQueries As System.Collections.Generic.Dictionary(Of String, VeltaNoExplorerQuery) = Me.RootWorkObject.ExplorerQueries()
                ' ContainsKey is checked first because the Dictionary indexer throws
                ' KeyNotFoundException for a missing key.
                If RootWorkObjectQueries.ContainsKey(Me._CashedSelectionQueryPropertyDefinition.GetValue(Me)) = True Then Me._CashedSelectionQuery = RootWorkObjectQueries(Me._CashedSelectionQueryPropertyDefinition.GetValue(Me))
            End If
            Return Me._CashedSelectionQuery
        End Get
    End Property
    Dim _CashedSelectionQueryPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Dim _CashedSelectionQuery As VeltaNoExplorerQuery

    ''' <summary>
    ''' The block never reports itself as scalable.
    ''' </summary>
    Public Overrides ReadOnly Property CanScale() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Drawing"
    ''' <summary>
    ''' Nothing is painted while the block is in creation. Otherwise the transformed block path is
    ''' stroked, never filled, with the rectangle child's pen. Then every child except the rectangle
    ''' draws itself with its own extended context. The rectangle child is never drawn directly; it
    ''' only supplies the pen.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim contextParentElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        'Dont draw it if the Block is in creation
        If Me.InCreation = True Then Exit Sub

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim oldLocalGraphicsPath As Drawing2D.GraphicsPath = CType(Me.BlockPath.Clone, Drawing2D.GraphicsPath)
        Dim oldContextAngle As Integer = Me.GetContextAngle(Context)
        Dim oldContextPosition As Point = Me.GetContextPosition(Context)

        Dim oldScale As Single = 1.0
        Me.GetScaleFactors(Context, ZoomRatio, ConsiderScale:=ConsiderScale, Scale:=oldScale)

        ' The drawing-area offset is divided by the zoom and stored as Integer, which rounds half
        ' to even. Example: an offset of 15 at zoom 2 gives 7.5, which becomes 8; 13 at zoom 2
        ' gives 6.5, which becomes 6.
        Dim OldDrawingAreaOffSetX As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim OldDrawingAreaOffSetY As Integer = DrawingAreaOffSet.Y / ZoomRatio


        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim oldDrawingAreaOffset As Point = New Point(OldDrawingAreaOffSetX, OldDrawingAreaOffSetY)
        Dim oldPath As Drawing2D.GraphicsPath = Me.GetScaledAndTranslatedPath(oldLocalGraphicsPath, oldScale, ZoomRatio, oldContextAngle, oldContextPosition, oldDrawingAreaOffset)

        ' The margin offset factor is the zoom times the scale of the context's root element, the
        ' same factor HitTest uses, so the drawn outline and the hit band line up.
        oldPath = GetPathOffSetted(oldPath, ZoomRatio * contextParentElement.Scale, MarginOffSet)

        GraphicalDisplayGraphics.DrawPath(Me.RectangleObject.Pen(ZoomRatio, Nothing), oldPath)

        oldPath.Dispose()

        'Draw text
        For Each drawingObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            If (Me.RectangleObject Is drawingObject) = False Then

                Dim NewContext As New VeltaNoDictionary(Context)
                NewContext.Add(drawingObject, "")

                ' Children receive the original, unzoomed DrawingAreaOffSet together with scale 1,
                ' ForThumbnail False and ShowEmptyAttributeNames False, whatever this call was
                ' given.
                drawingObject.Draw(NewContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, , MarginOffSet)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Builds the path exactly as Draw does and strokes it once as a highlight. The pen is the
    ''' rectangle's highlighted pen, or, when a brush is supplied, a new pen in that brush whose
    ''' width GetHighlightedPenWidth derives from the rectangle's line width and the zoom.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        Dim contextParentElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        Dim oldLocalGraphicsPath As Drawing2D.GraphicsPath = CType(Me.BlockPath.Clone, Drawing2D.GraphicsPath)
        Dim oldContextAngle As Integer = Me.GetContextAngle(Context)
        Dim oldContextPosition As Point = Me.GetContextPosition(Context)

        Dim oldScale As Single = 1.0
        Me.GetScaleFactors(Context, ZoomRatio, ConsiderScale:=ConsiderScale, Scale:=oldScale)

        Dim OldDrawingAreaOffSetX As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim OldDrawingAreaOffSetY As Integer = DrawingAreaOffSet.Y / ZoomRatio


        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim oldDrawingAreaOffset As Point = New Point(OldDrawingAreaOffSetX, OldDrawingAreaOffSetY)
        Dim oldPath As Drawing2D.GraphicsPath = Me.GetScaledAndTranslatedPath(oldLocalGraphicsPath, oldScale, ZoomRatio, oldContextAngle, oldContextPosition, oldDrawingAreaOffset)

        oldPath = GetPathOffSetted(oldPath, ZoomRatio * contextParentElement.Scale, MarginOffSet)

        Dim oldPen As Pen
        If BrushForHighlight Is Nothing Then
            oldPen = Me.RectangleObject.HighlightedPen(ZoomRatio)
        Else
            oldPen = New Pen(BrushForHighlight, VeltaNoDrawingObject.GetHighlightedPenWidth(Me.RectangleObject.LineWidth, ZoomRatio))
        End If

        GraphicalDisplayGraphics.DrawPath(oldPen, oldPath)

        oldPath.Dispose()

        ' Only a pen created in this method is disposed; the pen obtained from HighlightedPen was
        ' not created here and is left alone.
        If BrushForHighlight Is Nothing = False Then oldPen.Dispose()

    End Sub
    ''' <summary>
    ''' Draws the parent grouping first when asked. The selected path is built directly with
    ''' GetBlockPath at the current zoom rather than from the cached BlockPath. It is stroked with
    ''' the rectangle's pen and then overdrawn with a dashed pen in the background colour, giving
    ''' the selected line a broken look.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        Dim contextParentElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        If DrawParentGrouping = True Then If Me.ParentGraphicalGrouping Is Nothing = False Then Me.ParentGraphicalGrouping.DrawFromSelectedChild(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, DrawingAreaOffSet, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        If Me.ConstructionPoints.Count = 0 Then Exit Sub 'This fixes an error when a linked cause effects is added.

        If DrawingAreaOffSet.IsEmpty = True Then DrawingAreaOffSet = New Point(0, 0)
        Dim selectedPath As Drawing2D.GraphicsPath = Me.GetBlockPath(ZoomRatio)

        Dim oldContextAngle As Integer = Me.GetContextAngle(Context)
        Dim oldContextPosition As Point = Me.GetContextPosition(Context)

        Dim oldScale As Single = 1.0
        Me.GetScaleFactors(Context, ZoomRatio, ConsiderScale:=ConsiderScale, Scale:=oldScale)

        Dim OldDrawingAreaOffSetX As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim OldDrawingAreaOffSetY As Integer = DrawingAreaOffSet.Y / ZoomRatio

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim oldDrawingAreaOffset As Point = New Point(OldDrawingAreaOffSetX, OldDrawingAreaOffSetY)
        Dim oldPath As Drawing2D.GraphicsPath = Me.GetScaledAndTranslatedPath(selectedPath, oldScale, ZoomRatio, oldContextAngle, oldContextPosition, oldDrawingAreaOffset)

        oldPath = GetPathOffSetted(oldPath, ZoomRatio * contextParentElement.Scale, MarginOffSet)

        GraphicalDisplayGraphics.DrawPath(Me.RectangleObject.Pen(ZoomRatio, Nothing), oldPath)

        ' The overdraw pen has the rectangle's line width times the zoom, truncated by CInt with
        ' half-to-even rounding, so it covers the line exactly where its dashes fall.
        Dim backGroundPen As New Pen(BackColor, CInt(Me.RectangleObject.LineWidth * ZoomRatio))

        backGroundPen.DashStyle = Drawing2D.DashStyle.Dash
        ' Dash lengths are multiples of the pen width: 4 widths of background colour, then 2
        ' widths of gap where the line colour shows. Example: at width 3, that is 12 units hidden
        ' and 6 visible.
        backGroundPen.DashPattern = {4.0F, 2.0F}
        backGroundPen.DashCap = Drawing2D.DashCap.Round

        GraphicalDisplayGraphics.DrawPath(backGroundPen, oldPath)

        backGroundPen.Dispose()

        oldPath.Dispose()

        'Draw construction points
        'No need to send the Blockpath, because they do not need to be offsetted
        If VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint = False Then
            ' Construction points are skipped while the shared
            ' DrawObjectFromMovedConstructionPoint flag is set. The DrawConstructionPoints
            ' argument is only passed on to them, not tested here.
            For Each drawingObject As VeltaNoConstructionPoint In Me.ConstructionPoints.List
                Dim NewContext As New VeltaNoDictionary(Context)
                NewContext.Add(drawingObject, "")
                drawingObject.DrawSelected(NewContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
            Next
        End If

    End Sub
    Private Sub DrawText(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal MarginOffSet As Point = Nothing)
        'Parameters will depend on the decendent class

        'Draw text
        If Me.BlockText Is Nothing Then Exit Sub
        If Me.BlockText.Value.Trim = "" Then Exit Sub

        Dim NewContext As New VeltaNoDictionary(Context)
        NewContext.Add(Me.BlockText, "")

        Me.BlockText.Draw(NewContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, , MarginOffSet)
    End Sub
#End Region

#Region "Cash reset"
    ''' <summary>
    ''' The base runs first; when it returns False, this class's caches are left as they are and
    ''' False is passed up. The lookups keyed on property definitions (work object class, link
    ''' direction, selection query) recompute on their next read once their definition field is
    ''' Nothing. Text and cardinality rule caches use their boolean flags instead.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        Me._CashedPoint1 = Nothing
        Me._CashedRectangleObject = Nothing

        ' GraphicsPath and SolidBrush hold GDI+ handles, so the cached ones are disposed before
        ' the references are dropped.
        If Me._CashedBlockPath Is Nothing = False Then
            Me._CashedBlockPath.Dispose()
            Me._CashedBlockPath = Nothing
        End If

        Me._BlockTextCashed = False
        Me._CardinalityRuleNameCashed = False

        Me._CashedBackGroundColor = Nothing
        If Me._CashedBackGroundBrush Is Nothing = False Then
            Me._CashedBackGroundBrush.Dispose()
            Me._CashedBackGroundBrush = Nothing
        End If

        Me._CashedWorkObjectClassPropertyDefinition = Nothing
        Me._RepresentedWorkObject = Nothing
        Me._CashedLinkDirectionPropertyDefintion = Nothing
        Me._CashedSelectionQueryPropertyDefinition = Nothing

        Return True
    End Function
    ''' <summary>
    ''' Lighter reset that only drops the geometry and brush caches. The children, link, class and
    ''' property-derived caches stay valid.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then Return False

        If Me._CashedBlockPath Is Nothing = False Then
            Me._CashedBlockPath.Dispose()
            Me._CashedBlockPath = Nothing
        End If

        If Me._CashedBackGroundBrush Is Nothing = False Then
            Me._CashedBackGroundBrush.Dispose()
            Me._CashedBackGroundBrush = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Any added link may be the "Represents" link, so the cached work object is dropped and the
    ''' next read queries the links again.
    ''' </summary>
    Public Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        MyBase.AddToLinkCash(LinkToAdd)

        Me._RepresentedWorkObject = Nothing

    End Sub
    ''' <summary>
    ''' Same as for an added link: a removed link may have been the "Represents" link.
    ''' </summary>
    Public Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        MyBase.RemoveFromLinkCash(LinkToRemove)

        Me._RepresentedWorkObject = Nothing

    End Sub
    ''' <summary>
    ''' Keeps the child caches current without a rescan. A newly added rectangle replaces the cached
    ''' one, so the most recently added rectangle wins, whereas a rescan finds the first in the
    ''' list. A newly added text object becomes the cached block text.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        Dim addedRectangle As VeltaNoRectangleObject = TryCast(AddedObject, VeltaNoRectangleObject)
        If addedRectangle Is Nothing = False Then Me._CashedRectangleObject = addedRectangle

        Dim textObject As VeltaNoTextObject = TryCast(AddedObject, VeltaNoTextObject)
        If textObject Is Nothing = False Then
            Me._CashedBlockText = textObject
            Me._BlockTextCashed = True
        End If
    End Sub
    ''' <summary>
    ''' Only the rectangle cache is cleared here, and only when the removed object is the cached
    ''' rectangle; other children leave the caches alone.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        Dim removedRectangle As VeltaNoRectangleObject = TryCast(RemovedObject, VeltaNoRectangleObject)
        If removedRectangle Is Me._CashedRectangleObject Then Me._CashedRectangleObject = Nothing

    End Sub
    ''' <summary>
    ''' A change to the work object class or selection query definition clears that cached
    ''' definition, so the dependent value is looked up again on its next read.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        If ReferencePropertyDefinition Is Me._CashedWorkObjectClassPropertyDefinition Then Me._CashedWorkObjectClassPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is Me._CashedSelectionQueryPropertyDefinition Then Me._CashedSelectionQueryPropertyDefinition = Nothing
    End Sub
#End Region

#Region "Graphics Path"
    ''' <summary>
    ''' Local path from the block origin to Point1. The origin is (0,0) shifted by the offset
    ''' Position reports for the zoom; the far corner is Point1's stored position shifted by its own
    ''' offset. When the two points share an X or Y, the path is a single line, since a rectangle of
    ''' zero width or height would have no outline. Example: (0,0) and (40,0) give a line; (0,0) and
    ''' (40,20) give a 40 by 20 rectangle.
    ''' </summary>
    Protected Function GetBlockPath(Optional ByVal ZoomRatio As Single = 1) As Drawing2D.GraphicsPath
        Try
            ' Without construction points the result is Nothing, not an empty path.
            If Me.ConstructionPoints.Count = 0 Then Return Nothing

            Dim pathDouble1 As New Drawing2D.GraphicsPath
            Dim firstPoint As New Point(0, 0)
            firstPoint.Offset(Me.Position.GetMouseOffSetPoint(ZoomRatio))

            Dim secondPoint As Point = Me.Point1.StoredPosition
            secondPoint.Offset(Me.Point1.GetMouseOffSetPoint(ZoomRatio))

            NormalisePairOfPoints(firstPoint, secondPoint)

            If (firstPoint.X = secondPoint.X Or firstPoint.Y = secondPoint.Y) = True Then
                pathDouble1.AddLine(firstPoint, secondPoint)
            Else
                ' Width and height are taken as the second point minus the first, after
                ' NormalisePairOfPoints has adjusted the pair.
                Dim width As Integer = secondPoint.X - firstPoint.X
                Dim height As Integer = secondPoint.Y - firstPoint.Y
                Dim rect As New Rectangle(firstPoint, New Size(width, height))
                pathDouble1.AddRectangle(rect)
            End If

            Return pathDouble1

        Catch ex As Exception

            ' Any failure while building, for example a missing Point1, yields an empty path
            ' instead of an exception.
            Return New Drawing2D.GraphicsPath
        End Try
    End Function
#End Region

#Region "Hit Test"
    ''' <summary>
    ''' Converts an absolute position into Point1's position relative to the block. Example: a block
    ''' whose context position is (100,50) and a new position of (160,80) give relative coordinates
    ''' (60,30).
    ''' </summary>
    Public Sub SetPoint1Position(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal NewPosition As Point)
        'The point1 position is related to the Position property
        Me.Point1.RelativeX() = NewPosition.X - Me.GetContextPosition(RootGraphicalElement).X
        Me.Point1.RelativeY() = NewPosition.Y - Me.GetContextPosition(RootGraphicalElement).Y
    End Sub

    ''' <summary>
    ''' The displayed area's corners, shifted to absolute positions, are tested against the
    ''' selection area. With a negative selection width, a single corner inside returns Partial
    ''' immediately. Otherwise all four counted corners must be inside for Complete, and anything
    ''' less gives None, so Partial never comes from a non-negative width. On Partial or Complete,
    ''' the context is added to the already-selected list, which is created when the caller passes
    ''' none.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        Dim contextParentElement As VeltaNoGraphicalElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)

        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        'Check if the selection area contains all or part of the block.
        Dim absoluteContextPosition As Point = Me.GetContextPosition(GraphicalContext)

        Dim pointInside As Integer
        For Each drawingSize As Point In Me.GetDisplayedAreaCornersPointList(GraphicalContext)
            drawingSize.Offset(absoluteContextPosition)
            If Me.IsPointWithinSelectionArea(drawingSize, SelectionArea) = True Then
                pointInside += 1
                If SelectionArea.Width < 0 Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                    Return VeltaNoGraphicalObject.SelectionAreaResults.Partial
                End If
            End If
        Next

        If pointInside = 4 Then
            AlreadySelectedGraphicalContexts.Add(GraphicalContext)
            Return VeltaNoGraphicalObject.SelectionAreaResults.Complete
        End If

        Return VeltaNoGraphicalObject.SelectionAreaResults.None
    End Function

    ''' <summary>
    ''' Bounding box in local coordinates of the origin and Point1's stored position. Unlike
    ''' GetBlockPath, it ignores mouse offsets. Example: Point1 at (-30,20) gives X=-30, Y=0, width
    ''' 30, height 20.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim Xmin As Integer
        Dim Ymin As Integer
        Dim Xmax As Integer
        Dim Ymax As Integer

        'The displaying area is independent of the text angle because of the fact that the text always displays with angle 0
        If Me.Point1.StoredPosition.X > 0 Then
            Xmin = 0
            Xmax = Me.Point1.StoredPosition.X
        Else
            Xmin = Me.Point1.StoredPosition.X
            Xmax = 0
        End If

        If Me.Point1.StoredPosition.Y > 0 Then
            Ymin = 0
            Ymax = Me.Point1.StoredPosition.Y
        Else
            Ymin = Me.Point1.StoredPosition.Y
            Ymax = 0
        End If

        Dim NewRectangle As New Rectangle
        NewRectangle.X = Xmin
        NewRectangle.Y = Ymin
        NewRectangle.Width = Xmax - Xmin
        NewRectangle.Height = Ymax - Ymin

        ' A flat side is widened to a 2-unit band centred on the line. Example: Point1 at (40,0)
        ' gives Y=-1 and height 2, so the area still has four distinct corners for
        ' SelectionAreaHitTest.
        If NewRectangle.Width = 0 Then
            NewRectangle.X = NewRectangle.X - 1
            NewRectangle.Width = 2
        End If
        If NewRectangle.Height = 0 Then
            NewRectangle.Y = NewRectangle.Y - 1
            NewRectangle.Height = 2
        End If

        Return NewRectangle
    End Function

#End Region

    ''' <summary>
    ''' Association blocks have no connections, so there is nothing to update.
    ''' </summary>
    Public Overrides Sub UpdateConnections()
        'Do Nothing, association block doesn't have any connection
    End Sub
    ''' <summary>
    ''' Records this block with the work blocks it currently covers. The block that the session
    ''' reports as being inserted is left out. Dictionary.Add throws on a duplicate key, so each
    ''' block can be added only once per dictionary.
    ''' </summary>
    Public Overrides Function ListAllAssociationBlocks(Optional ByVal CurrentList As Generic.Dictionary(Of VeltaNoAssociationBlock, Generic.List(Of VeltaNoWorkBlock)) = Nothing) As Generic.Dictionary(Of VeltaNoAssociationBlock, Generic.List(Of VeltaNoWorkBlock))
        If CurrentList Is Nothing Then CurrentList = New Generic.Dictionary(Of VeltaNoAssociationBlock, Generic.List(Of VeltaNoWorkBlock))
        If Me.Session.AssociationBlockBeingInserted Is Me = False Then CurrentList.Add(Me, Me.GetWorkBlocksWithinArea)
        Return CurrentList
    End Function
    ''' <summary>
    ''' Scans every work block of the top-level graphical object and skips those whose class is a
    ''' subclass of "Association block", this one included. A work block counts only when its
    ''' position point lies inside this block's filled path. A block whose body overlaps the area
    ''' but whose position is outside is not included.
    ''' </summary>
    Public Function GetWorkBlocksWithinArea() As Generic.List(Of VeltaNoWorkBlock)
        Dim newList As New Generic.List(Of VeltaNoWorkBlock)

        For Each graphicalObject As VeltaNoWorkBlock In Me.TopLevelParentGraphicalObject.ChildrenWorkBlocks.List
            If graphicalObject.Class.IsSubClassOf("Association block") = False Then
                If Me.Contains(Me.TopLevelParentGraphicalElement, graphicalObject.GetContextPosition(Me.TopLevelParentGraphicalElement)) = True Then newList.Add(graphicalObject)
            End If
        Next

        Return newList
    End Function
    ''' <summary>
    ''' Blocks inside a library are left alone. Elsewhere, a pasted block without a represented work
    ''' object opens the selection dialog through LinkWithWorkObject, and cancelling it deletes the
    ''' pasted block.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As Generic.List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        If Me.IsInLibrary = True Then Exit Sub

        If Me.RepresentedWorkObject Is Nothing Then
            Me.LinkWithWorkObject()
        End If
    End Sub

    ''' <summary>
    ''' Without an argument, the user picks an object in an explorer over the root work object,
    ''' filtered by SelectionQuery. Only the first selected object is used, and it must be a
    ''' subclass of WorkObjectClass, or any work object when no class is set. With an argument, no
    ''' dialog or class check happens. The block is then linked with "Represents", the parent's
    ''' caches are reset with their children, and the UI refresh is raised when RaiseRefresh is
    ''' True.
    ''' </summary>
    Private Sub LinkWithWorkObject(Optional ByVal WorkObjectToLinkTo As VeltaNoWorkObject = Nothing, Optional ByVal RaiseRefresh As Boolean = True)

        If WorkObjectToLinkTo Is Nothing = True Then

            Dim selectedObjects As Generic.List(Of VeltaNoObject) = MyBase.Session.ActiveUI.ShowExplorer(Me.RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.ShowProject, VeltaNoInterfaces.TreeViewSetups.None, "", Me.SelectionQuery, True, "", False, False, False, False)
            If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then

                ' A cancelled or empty selection deletes the block only when it has no represented
                ' work object yet. An already linked block keeps its existing link.
                If Me.RepresentedWorkObject Is Nothing Then Me.DeleteObject(True, True, False, False)

                Exit Sub
            End If

            ' A selected object that is not a VeltaNoWorkObject becomes Nothing and fails the
            ' class check below.
            WorkObjectToLinkTo = TryCast(selectedObjects(0), VeltaNoWorkObject)

            'Check that the selected object is in the right class
            Dim objectHasRightClass As Boolean = False
            If WorkObjectToLinkTo Is Nothing = False Then

                'If a work class is not selected we allow any type
                If (Me.WorkObjectClass Is Nothing) = False Then
                    'May be compatible
                    If WorkObjectToLinkTo.Class.IsSubClassOf(Me.WorkObjectClass.Name) = True Then objectHasRightClass = True

                Else
                    'No need to check for the class
                    objectHasRightClass = True

                End If

            End If

            ' A selection of the wrong class shows a message naming the expected class, or "work
            ' object" when none is set. It then deletes the block, whether or not it was already
            ' linked.
            If objectHasRightClass = False Then
                MyBase.Session.ActiveUI.ShowMessage("You must select a " + If(Me.WorkObjectClass Is Nothing, "work object", Me.WorkObjectClass.Name) + ".", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.DeleteObject(False, False, False, False)
                Exit Sub
            End If


        End If


        Me.LinkWith(WorkObjectToLinkTo, "Represents")

        ' ResetChildrenCash True asks the parent to reset its children's caches along with its own
        ' after the new link.
        Me.Parent.ResetCashedValues(True)

        If RaiseRefresh = True Then Me.Raise_UIRefresh()

    End Sub

    ''' <summary>
    ''' The base template is filled first. The "Select location" button is added to the Home tab and
    ''' also becomes the double-click action, but only when the block is not in a library and is not
    ''' its own top-level element.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        'The association block creation is not possible in library.
        If Me.RootLibrary Is Nothing = True AndAlso (Me.TopLevelParentGraphicalElement Is Me) = False Then
            Dim homeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim selectLocationSection As VeltaNoRibbonTabSection = homeTab.GetOrCreateSection("Select location", "")

            Dim selectLocationButton As VeltaNoRibbonItem = selectLocationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "PanelLarge", VeltaNoRibbonItem.Sizes.Large, "Select location", Me, Me.cstSelectLocation, True, False, Nothing, False, "")

            UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = selectLocationButton
        End If

        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' The select-location call reruns the work object selection and returns, so the base never
    ''' sees it; every other call is passed to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall

            Case Me.cstSelectLocation
                Me.LinkWithWorkObject()
                Exit Sub
        End Select

        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
    End Sub
    Private Sub CreateWorkObjectIfNeeded(ByVal ParentWorkObject As VeltaNoWorkObject)

        If Me.WorkObjectClass Is Nothing = True Then Exit Sub

        Dim foundObjects As Generic.List(Of VeltaNoObject) = Me.GetWorkObject

        'Create the new work object if needed
        If foundObjects.Count = 0 Then
            Dim newWorkObject As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(ParentWorkObject, Me.WorkObjectClass.Name, , False)
            Me.LinkWithWorkObject(newWorkObject)
        End If
    End Sub
    ''' <summary>
    ''' Returns the objects linked in the FROM direction under the "Represents" name. The list may
    ''' be empty, and RepresentedWorkObject only uses its first entry.
    ''' </summary>
    Private Function GetWorkObject() As Generic.List(Of VeltaNoObject)
        Return Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "Represents")
    End Function

    ''' <summary>
    ''' Exploring goes to the represented work object and passes PropertyName on. Without one, the
    ''' base explore runs with its default property name.
    ''' </summary>
    Public Overrides Sub Explore(Optional ByVal PropertyName As String = "")

        Dim foundWorkObject As VeltaNoWorkObject = Me.RepresentedWorkObject
        If foundWorkObject Is Nothing = False Then
            foundWorkObject.Explore(PropertyName)
        Else
            MyBase.Explore()
        End If


    End Sub

    ''' <summary>
    ''' Turns the previous and current coverage maps into link changes for this block's work object.
    ''' Work blocks in the current list gain a link named after the cardinality rule. Work blocks
    ''' only in the previous list lose it. A block missing from a map counts as covering nothing.
    ''' Example: a block absent from the previous map only adds links; one absent from the current
    ''' map only removes them.
    ''' </summary>
    Public Sub UpdateAssociations(ByVal PreviousAssociationBlocksList As Generic.Dictionary(Of VeltaNoAssociationBlock, Generic.List(Of VeltaNoWorkBlock)), ByVal CurrentAssociationBlocksList As Generic.Dictionary(Of VeltaNoAssociationBlock, Generic.List(Of VeltaNoWorkBlock)))

        If Me.ParentGraphicalObject Is Nothing = True Then Exit Sub
        ' While the top-level object is moving after a thumbnail insert, associations are left
        ' untouched.
        If Me.TopLevelParentGraphicalObject.MoveAfterThumbnailInsert = True Then Exit Sub


        'the first thing to check is if the association block contains an Association less work object, in the case, no association can take place 
        If Me.RepresentedWorkObject Is Nothing Then Exit Sub

        'First add all the associations for the new block
        Dim PreviousWorkBlocks As New Generic.List(Of VeltaNoWorkBlock)

        'initialisation for the case this is the first insert of the association  
        If PreviousAssociationBlocksList.ContainsKey(Me) = True Then PreviousWorkBlocks = PreviousAssociationBlocksList(Me)

        Dim CurrentWorkBlocks As New Generic.List(Of VeltaNoWorkBlock)
        ' Missing keys leave an empty list, so the loops below simply do nothing for that side.
        If CurrentAssociationBlocksList.ContainsKey(Me) = True Then CurrentWorkBlocks = CurrentAssociationBlocksList(Me)


        ' Terminal junctions and work blocks without a represented work object are skipped. For
        ' the others, a missing work object class or an empty rule name ends the whole method at
        ' once, so the removal loop does not run either.
        For Each workBlock As VeltaNoWorkBlock In CurrentWorkBlocks

            'Filter out graphical elements
            Dim graphicalObjectToIgnore As VeltaNoGraphicalTerminalJunction = TryCast(workBlock, VeltaNoGraphicalTerminalJunction)
            If graphicalObjectToIgnore Is Nothing = True Then
                If workBlock.RepresentedWorkObject Is Nothing = False Then

                    'Pass the associations if any
                    If Me.WorkObjectClass Is Nothing = True Then Exit Sub

                    'Determine the link direction
                    If Me.CardinalityRuleName = "" Then Exit Sub
                    ' Only work blocks that are not representation blocks and whose work object is
                    ' locatable are linked. TO and NONE link this block's object to the work
                    ' block's object; FROM links the other way.
                    If workBlock.RepresentationBlock = False AndAlso workBlock.RepresentedWorkObject.IsLocatable = True Then

                        Select Case Me.LinkDirection
                            Case VeltaNoRelationalLink.LinkDirections.TO, VeltaNoRelationalLink.LinkDirections.NONE
                                Me.RepresentedWorkObject.LinkWith(workBlock.RepresentedWorkObject, Me.CardinalityRuleName)

                            Case Else
                                workBlock.RepresentedWorkObject.LinkWith(Me.RepresentedWorkObject, Me.CardinalityRuleName)
                        End Select

                    End If

                End If


            End If

        Next

        'Depending on the direction, remove the associations that are not there anymore
        For Each workBlock As VeltaNoWorkBlock In PreviousWorkBlocks

            ' Only blocks that were covered before and are not in the current list lose their
            ' link.
            If CurrentWorkBlocks.Contains(workBlock) = False Then
                'Filter out graphical elements
                Dim graphicalObjectToIgnore As VeltaNoGraphicalTerminalJunction = TryCast(workBlock, VeltaNoGraphicalTerminalJunction)
                If graphicalObjectToIgnore Is Nothing = True Then
                    If workBlock.RepresentedWorkObject Is Nothing = False Then
                        ' Reads as "rule name not empty and work object class set"; And evaluates
                        ' both sides. The unlink passes this block's LinkDirection and rule name.
                        If Me.CardinalityRuleName = "" = False And Me.WorkObjectClass Is Nothing = False Then

                            workBlock.RepresentedWorkObject.UnlinkFrom(Me.RepresentedWorkObject, Me.LinkDirection, Me.CardinalityRuleName)

                        End If

                    End If

                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Answers two base queries here, each under two spellings: "WORKOBJECT" or "GETWORKOBJECT",
    ''' and "WORKOBJECTCLASS" or "GETWORKOBJECTCLASS". The match is case-sensitive, so the name must
    ''' arrive in upper case. Every other query goes to the base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        'Evaluate the query expression before executing it

        Dim oldList As New Generic.List(Of VeltaNoObject)

        Select Case BaseQuery
            Case "WORKOBJECT", "GetWorkObject".ToUpper
                QueryResult.ResultList = Me.GetWorkObject
                Return QueryResult

            Case "WORKOBJECTCLASS", "GetWorkObjectClass".ToUpper
                QueryResult.ResultList = Me.GetWorkObjectClass
                Return QueryResult
        End Select

        Return MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
    End Function
    ''' <summary>
    ''' Returns an empty list, or a list holding only the work object class.
    ''' </summary>
    Private Function GetWorkObjectClass() As Generic.List(Of VeltaNoObject)
        Dim newList As New Generic.List(Of VeltaNoObject)

        If Me.WorkObjectClass Is Nothing = False Then newList.Add(Me.WorkObjectClass)

        Return newList
    End Function
    ''' <summary>
    ''' Builds a fresh, uncached block path at zoom 1 and places it with the combined angles of the
    ''' natural context and the position relative to the top-level element. The block's combined
    ''' scale is used as the scale argument when a parent graphical element exists. The result is
    ''' handed to the top-level element's watermark drawing objects for the given purpose.
    ''' </summary>
    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        Dim oldLocalGraphicsPath As Drawing2D.GraphicsPath = Me.GetBlockPath
        Dim oldContextAngle As Integer = Me.GetCombinedAngles(Me.GetNaturalGraphicalContext)

        'As blocks cant be scaled for now, the parentscale will be used.
        Dim oldContextPosition As Point = Me.GetContextPosition(Me.TopLevelParentGraphicalElement)
        Dim oldParentsScaleX As Single
        If Me.ParentGraphicalElement Is Nothing = False Then
            oldParentsScaleX = Me.GetCombinedScalesEx
        End If


        Dim oldScale As Single = 1.0
        Me.TopLevelParentGraphicalElement.WatermarkDrawingObjects.AddPathIfNeeded(Me.GetScaledAndTranslatedPath(oldLocalGraphicsPath, oldParentsScaleX, 1, oldContextAngle, oldContextPosition, ), Purpose)

    End Sub
    ''' <summary>
    ''' Non-printable blocks return the list unchanged. Otherwise the outline becomes a polyline in
    ''' the rectangle's unzoomed pen colour, width and line style, followed by the exported objects
    ''' of each displayed child other than the rectangle. An exception while exporting the outline
    ''' returns the list at once, so no children are exported either.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As Generic.List(Of VeltaNoExportedObject) = Nothing) As Generic.List(Of VeltaNoExportedObject)
        'NOTE: As xfers will have their own entity name, graphical blocks will be only used for decorative parts or for arrow heads which
        ' will be simple shapes, so not numerous, and so there is no need to handle this kind of things for the moment.

        If Me.Printable = False Then Return AlreadyExportedObjects

        'Draw the Association block
        Try
            Dim localGraphicsPath As Drawing2D.GraphicsPath = CType(Me.BlockPath.Clone, Drawing2D.GraphicsPath)

            Dim contextAngle As Integer = Me.GetContextAngle(GraphicalContext)

            Dim contextPosition As Point = Me.GetContextPosition(GraphicalContext)

            Dim exportScale As Single = 1.0
            ' Export uses zoom 1, so coordinates are in drawing units; the same scale is used for
            ' the margin offset below.
            Me.GetScaleFactors(GraphicalContext, 1.0, Scale:=exportScale)

            Dim oldPath As Drawing2D.GraphicsPath = Me.GetScaledAndTranslatedPath(localGraphicsPath, exportScale, 1, contextAngle, contextPosition)

            oldPath = GetPathOffSetted(oldPath, exportScale)

            Dim PointList As New Generic.List(Of Point)
            For Each pathPoint As PointF In oldPath.PathPoints
                ' PointF coordinates become integers with half-to-even rounding. Example: 12.5
                ' becomes 12 and 13.5 becomes 14.
                PointList.Add(New Point(pathPoint.X, pathPoint.Y))
            Next

            oldPath.Dispose()

            Dim newEntity As New VeltaNoExportedPolyLineObject(PointList, Me.RectangleObject.Pen(1, Nothing).Color, Me.RectangleObject.Pen(1, Nothing).Width, Me.RectangleObject.LineStyle, True, False, Color.Transparent)
            AlreadyExportedObjects.Add(newEntity)

        Catch ex As Exception
            Return AlreadyExportedObjects

        End Try

        'Draw the text children
        For Each GraphicalObject As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
            ' Each child is read as a VeltaNoWorkObject for its Displayed flag. Hidden children
            ' and the rectangle child are left out of the export.
            If CType(GraphicalObject, VeltaNoWorkObject).Displayed = True Then
                If (GraphicalObject Is Me.RectangleObject) = False Then

                    Dim NewContext As New VeltaNoDictionary(GraphicalContext)
                    NewContext.Add(GraphicalObject, "")
                    AlreadyExportedObjects = GraphicalObject.GetExportedObjects(NewContext, AlreadyExportedObjects)
                End If
            End If
        Next

        Return AlreadyExportedObjects
    End Function

#Region "Copy"
    Public Overrides Sub Copy(Optional ClearCopiedObjectList As Boolean = False, Optional ForceCTRLPressed As Boolean = False)
        'The optional's are needed to call the ctrlv edit procedure from the controls caller. 
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)
    End Sub

#End Region

End Class
