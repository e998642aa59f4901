' Draws an existing layout block on a sheet at this object's own construction point, with the
' block found through a link named "LayoutReprentationOf". Three display options (drill hole
' pattern layer, dimensions and partial layout view) are kept as class property values stored as
' cstVeltaNoTRUE or cstVeltaNoFALSE text. Each option is cached on first read, and setting its
' definition field back to Nothing makes the next read load it again. Drawing, hit testing,
' highlighting, selection and export all start from the displayed rectangle; in partial view that
' rectangle is cropped between two sizing handles kept among the construction points. Ribbon items
' change the options through ExecuteFunctionCall, RaiseEvent_ObjectValueChanged rebuilds the
' ribbon when one of them changes, and the reset overrides clear local caches and pass the reset
' on to the linked block.
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class VeltaNoLayoutRepresentation
    Inherits VeltaNoGraphicalObject

#Region "Cach"
    ''' <summary>
    ''' Linked block, filled lazily by RepresentationOf. While it is Nothing, every read looks up
    ''' the links again. Only ResetCachedLinksAndObjects clears it after it has been set.
    ''' </summary>
    Private _CashedRepresentationOf As VeltaNoLayoutBlock = Nothing
    ''' <summary>
    ''' These definition fields also serve as "loaded" flags. While one is Nothing, the matching
    ''' getter reads the stored text again and refreshes the Boolean kept below.
    ''' </summary>
    Private _CashedShowDrillHolePatternPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShowDimensionsPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedPartialLayoutViewPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Built once by SizingHandles, and no other member of this class writes it, so it stays as
    ''' built for the life of the object.
    ''' </summary>
    Private _CashedSizingHandles As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' The lower-left handle is item 0 of SizingHandles and the top-right handle is item 1. Both
    ''' are cached on first successful lookup.
    ''' </summary>
    Private _CashedLowerLeftSizingHandle As VeltaNoSizingHandle = Nothing
    Private _CashedTopRightSizingHandle As VeltaNoSizingHandle = Nothing
    ''' <summary>
    ''' These Booleans are valid only while the matching definition field above is not Nothing.
    ''' Otherwise they hold whatever was loaded last.
    ''' </summary>
    Private _CashedShowDrillHolePattern As Boolean
    Private _CashedShowDimensions As Boolean
    Private _CashedPartialLayoutView As Boolean

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Blank construction passes the flag to the base only. No construction point, link or display
    ''' option is created here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The order is: base object, construction point at ReferencePosition, link to the block, then
    ''' the drill hole option copied from the block's active layer. Last comes the parent
    ''' notification, which a derived class skips by passing FromDerivedClass True.
    ''' </summary>
    Public Sub New(ByVal ParentSheet As VeltaNoSheet, ByVal RepresentedLayoutBlock As VeltaNoLayoutBlock, ByVal ReferencePosition As Point, Optional ByVal ClassName As String = "Layout representation", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(ParentSheet, ClassName, IsSystem, [ReadOnly], True, Nothing)

        ' The point is created with Me as its owner, and its X and Y come from ReferencePosition.
        ' The local variable is not read again.
        Dim RepresentationConstructionPoint As VeltaNoConstructionPoint = New VeltaNoConstructionPoint(Me, "Construction Point", ReferencePosition.X, ReferencePosition.Y, False, False, True)

        ' The link name must match, letter for letter, the name searched by RepresentationOf and
        ' by the three reset methods. Otherwise the block is never found again.
        LinkWith(RepresentedLayoutBlock, "LayoutReprentationOf", Nothing, True)

        ' Only MainView and DrillHolePattern are mapped. Any other layer value leaves
        ' ShowDrillHolePattern at its stored value, and the setter writes nothing when the value
        ' is unchanged.
        Dim ActiveLayer As VeltaNoLayoutBlock.Layers = RepresentedLayoutBlock.ActiveLayer
        Select Case ActiveLayer
            Case VeltaNoLayoutBlock.Layers.MainView
                ShowDrillHolePattern = False
            Case VeltaNoLayoutBlock.Layers.DrillHolePattern
                ShowDrillHolePattern = True
        End Select
        ' The parent is told about the new child only after the link and options exist, so
        ' handlers of that event can already read RepresentationOf.
        If Not FromDerivedClass Then Parent(False).RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region

#Region "Display properties"
    ''' <summary>
    ''' Takes the first object linked in the FROM direction under the representation link name.
    ''' TryCast turns a non-block into Nothing. Callers throughout the class stop or return early on
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property RepresentationOf As VeltaNoLayoutBlock
        Get
            If _CashedRepresentationOf Is Nothing Then
                Dim LinkedDictionary As VeltaNoDictionary = LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "LayoutReprentationOf")
                If LinkedDictionary.Count > 0 Then _CashedRepresentationOf = TryCast(LinkedDictionary.List(0), VeltaNoLayoutBlock)
            End If
            Return _CashedRepresentationOf
        End Get
    End Property

    ''' <summary>
    ''' Always Nothing. Click detection instead builds its own rectangle path in HitTest.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            Return Nothing
        End Get

    End Property
    ''' <summary>
    ''' Selects which block layer Draw passes to DrawFromInstance, through ActiveLayer. Example:
    ''' after the setter writes True, the definition is cleared, and the next read fetches "Show
    ''' drillhole pattern" again and caches True.
    ''' </summary>
    Public Property ShowDrillHolePattern As Boolean
        Get
            If _CashedShowDrillHolePatternPropertyDefinition Is Nothing Then
                _CashedShowDrillHolePatternPropertyDefinition = [Class]("Show drillhole pattern", True)
                Dim ValueToReturn As String = _CashedShowDrillHolePatternPropertyDefinition.GetValue(Me, True)
                ' Any stored text other than cstVeltaNoTRUE reads as False.
                If ValueToReturn = cstVeltaNoTRUE Then
                    _CashedShowDrillHolePattern = True
                Else
                    _CashedShowDrillHolePattern = False
                End If
            End If
            Return _CashedShowDrillHolePattern
        End Get
        Set(ByVal Value As Boolean)
            ' The comparison uses the getter, so the stored value is reloaded first when its
            ' cache has been cleared. A write happens only when the value differs from it.
            If Value = ShowDrillHolePattern Then Exit Property
            Select Case Value
                Case True
                    [Class]("Show drillhole pattern", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    [Class]("Show drillhole pattern", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
            _CashedShowDrillHolePatternPropertyDefinition = Nothing 'Throw away the cash to force to take the new value
        End Set
    End Property
    ''' <summary>
    ''' Passed as the last argument to both DrawFromInstance and GetExportedObjectsFromInstance, so
    ''' dimensions show on screen and in export alike.
    ''' </summary>
    Public Property ShowDimensions As Boolean
        Get
            If _CashedShowDimensionsPropertyDefinition Is Nothing Then
                _CashedShowDimensionsPropertyDefinition = [Class]("Show dimensions", True)
                Dim ValueToReturn As String = _CashedShowDimensionsPropertyDefinition.GetValue(Me, True)
                If ValueToReturn = cstVeltaNoTRUE Then
                    _CashedShowDimensions = True
                Else
                    _CashedShowDimensions = False
                End If
            End If
            Return _CashedShowDimensions
        End Get
        Set(ByVal Value As Boolean)
            ' Same rule as ShowDrillHolePattern: the comparison uses the getter, and
            ' clearing the definition forces a reload.
            If Value = ShowDimensions Then Exit Property
            Select Case Value
                Case True
                    [Class]("Show dimensions", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    [Class]("Show dimensions", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
            _CashedShowDimensionsPropertyDefinition = Nothing 'Throw away the cash to force to take the new value
        End Set
    End Property

    ''' <summary>
    ''' True maps to DrillHolePattern and False to MainView. This is the same mapping the
    ''' constructor reads in the other direction.
    ''' </summary>
    Private ReadOnly Property ActiveLayer As VeltaNoLayoutBlock.Layers
        Get
            If ShowDrillHolePattern Then Return VeltaNoLayoutBlock.Layers.DrillHolePattern Else Return VeltaNoLayoutBlock.Layers.MainView
        End Get
    End Property

    Public Overrides ReadOnly Property ActiveLayoutLayer As VeltaNoLayoutBlock.Layers
        Get
            Return ActiveLayer
        End Get
    End Property

    ''' <summary>
    ''' Scaling is allowed, so Scale(1) takes part in GetDisplayedArea,
    ''' GetDisplayedAreaCornersPointList and image export.
    ''' </summary>
    Public Overrides ReadOnly Property CanScale As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The explorable object is this representation itself, not the linked block.
    ''' </summary>
    Public Overrides ReadOnly Property CorrespondingExplorableObject As VeltaNoObject
        Get
            Return Me
        End Get
    End Property

#Region "Partial layout view"
    ''' <summary>
    ''' Same caching scheme as the other two options, but wrapped in Try. Any exception while
    ''' loading makes this read return False instead of throwing.
    ''' </summary>
    Public Property PartialLayoutView As Boolean
        Get
            Try
                If _CashedPartialLayoutViewPropertyDefinition Is Nothing Then
                    _CashedPartialLayoutViewPropertyDefinition = [Class]("Partial layout view", True)
                    Dim ValueToReturn As String = _CashedPartialLayoutViewPropertyDefinition.GetValue(Me, True)
                    If ValueToReturn = cstVeltaNoTRUE Then
                        _CashedPartialLayoutView = True
                    Else
                        _CashedPartialLayoutView = False
                    End If
                End If
                Return _CashedPartialLayoutView
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Exceptions from the lookup or from SetValue are swallowed, so the caller gets no
            ' signal that the write failed.
            Try
                ' Like the other two setters, this compares with the getter, so the stored
                ' value is reloaded first when its cache has been cleared.
                If Value = PartialLayoutView Then Exit Property
                Select Case Value
                    Case True
                        [Class]("Partial layout view", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                    Case False
                        [Class]("Partial layout view", True).SetValue(Me, cstVeltaNoFALSE, True, False)
                End Select
                _CashedPartialLayoutViewPropertyDefinition = Nothing 'Throw away the cash to force to take the new value
            Catch ex As Exception
                'Do nothing
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Collects the construction points that are sizing handles and makes sure there are at least
    ''' two. Missing handles are created at (0, 0) and the collection is rebuilt. If any step
    ''' throws, an empty dictionary is cached and kept, and then both handle properties return
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property SizingHandles As VeltaNoDictionary
        Get
            If _CashedSizingHandles Is Nothing Then
                Try
                    ' Each pass rebuilds the dictionary from ConstructionPoints, so the result
                    ' holds only handles found there. The loop ends once a pass finds two or more.
                    Do
                        _CashedSizingHandles = New VeltaNoDictionary
                        For Each CP As VeltaNoConstructionPoint In ConstructionPoints.List
                            Dim SizingHandle As VeltaNoSizingHandle = TryCast(CP, VeltaNoSizingHandle)
                            If SizingHandle IsNot Nothing Then _CashedSizingHandles.Add(SizingHandle, "")
                        Next
                        If _CashedSizingHandles.Count < 2 Then
                            ' The range runs from Count to 1. With 0 handles found this makes two
                            ' handles (i = 0 and 1), and with 1 found it makes one.
                            For i As Integer = _CashedSizingHandles.Count To 1
                                ' A new handle sits at (0, 0). With both handles at (0, 0),
                                ' GetDisplayedArea yields width 0 and height 0 in partial view.
                                Dim NewSizingHandle As New VeltaNoSizingHandle(Me, "Sizing handle", 0, 0, False, False, False)
                                _CashedSizingHandles.Add(NewSizingHandle, "")
                            Next
                        Else
                            Exit Do
                        End If
                    Loop
                Catch ex As Exception
                    _CashedSizingHandles = New VeltaNoDictionary
                End Try
            End If
            Return _CashedSizingHandles
        End Get
    End Property

    ''' <summary>
    ''' "Lower-left" is simply the first sizing handle in construction point order. It is Nothing
    ''' when SizingHandles is empty.
    ''' </summary>
    Public ReadOnly Property LowerLeftSizingHandle As VeltaNoSizingHandle
        Get
            If _CashedLowerLeftSizingHandle Is Nothing Then
                If SizingHandles.Count > 0 Then _CashedLowerLeftSizingHandle = TryCast(SizingHandles.List(0), VeltaNoSizingHandle)
            End If
            Return _CashedLowerLeftSizingHandle
        End Get
    End Property

    ''' <summary>
    ''' The second sizing handle in construction point order. It needs at least two entries in
    ''' SizingHandles, otherwise it stays Nothing.
    ''' </summary>
    Public ReadOnly Property TopRightSizingHandle As VeltaNoSizingHandle
        Get
            If _CashedTopRightSizingHandle Is Nothing Then
                If SizingHandles.Count > 1 Then _CashedTopRightSizingHandle = TryCast(SizingHandles.List(1), VeltaNoSizingHandle)
            End If
            Return _CashedTopRightSizingHandle
        End Get
    End Property
#End Region


    ''' <summary>
    ''' The block's whole area, with no partial-view cropping. Without a block, Return Nothing gives
    ''' the default Rectangle, with every field at zero.
    ''' </summary>
    Public ReadOnly Property NaturalDisplayedArea As Rectangle
        Get
            If RepresentationOf IsNot Nothing Then
                Return RepresentationOf.DisplayedArea
            Else
                Return Nothing
            End If
        End Get
    End Property

#Region "Object path used for the click detection"

    ''' <summary>
    ''' In partial view, and only while this object is selected, the sizing handles are tested first
    ''' and the first handle hit wins. Otherwise the displayed rectangle, moved into screen space
    ''' the way Draw does it, is tested and yields Me or Nothing.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As System.Drawing.Point, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        'Loosen up the context
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        If Not Displayed Then Return Nothing 'If this draw sequence is requested from a displayed object to display its members, you have to leave because this process does not belong to the begining eof the hierarchy

        Dim HitObject As VeltaNoGraphicalElement = Nothing
        ' Handles are only tested while selected, matching DrawSelected, which is where they are
        ' drawn.
        If PartialLayoutView AndAlso SelectedObjects.ContainsVeltaNoObject(Me) Then
            For Each SizingHandle As VeltaNoSizingHandle In SizingHandles.List
                ' Each handle gets its own copy of the context, so one handle's test cannot change
                ' what the next one receives.
                Dim NewContext As New VeltaNoDictionary(Context)
                HitObject = SizingHandle.HitTest(NewContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, False, 1, False, Nothing, MarginOffSet)
                If HitObject IsNot Nothing Then Return HitObject
            Next
        End If

        Dim RectangleGraphicsPath As New Drawing2D.GraphicsPath
        ' The rectangle here is in object coordinates. It is rotated, scaled and moved by the
        ' calls below.
        RectangleGraphicsPath.AddRectangle(DisplayedArea)

        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        Dim res As Single
        ' res is filled by reference with the scale factor used for the path transform.
        GetScaleFactors(Context, ZoomRatio, res, ConsiderScale)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Nothing is passed as the drawing-area offset, whereas Draw, DrawMouseOver and
        ' DrawSelected pass their ClipContextOffset here.
        Dim ScaledRectanglegraphicPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(RectangleGraphicsPath, res, ZoomRatio, ContextAngle, ContextPosition, Nothing)
        ' The margin offset is applied with zoom times the element's scale, the same factor Draw
        ' uses, so the hit area lines up with the drawn rectangle.
        ScaledRectanglegraphicPath = GetPathOffSetted(ScaledRectanglegraphicPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)
        If HitObject Is Nothing Then
            If ScaledRectanglegraphicPath.IsVisible(AbsoluteMousePosition) Then HitObject = Me
        End If
        ScaledRectanglegraphicPath.Dispose()
        Return HitObject
    End Function

#End Region

#Region "Links presence validation and cash resets"
    ''' <summary>
    ''' Returns the first link of any direction and any name between the object and the object it is
    ''' located in, or Nothing if there is none.
    ''' </summary>
    Private Function GetContextualLinkIfExists(ByVal LayedOutWorkObject As VeltaNoWorkObject) As VeltaNoRelationalLink
        Dim LinksList As VeltaNoDictionary = LayedOutWorkObject.GetLinksWithObject(LayedOutWorkObject.LocatedIn(False), VeltaNoRelationalLink.LinkDirections.NONE, "")
        If LinksList.Count > 0 Then Return CType(LinksList.List(0), VeltaNoRelationalLink)
        Return Nothing 'No link found
    End Function

    ''' <summary>
    ''' The base reset runs first, and a False result stops here as well. Then the first
    ''' representation link with a destination gets a full reset with children, using the same
    ''' AlreadyResetObjects set. Finally the three option definitions are cleared so the next reads
    ''' reload them.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        For Each CurrentLink As VeltaNoRelationalLink In _RelationalLinks.List
            If CurrentLink.CardinalityRule IsNot Nothing AndAlso CurrentLink.CardinalityRule.Name = "LayoutReprentationOf" Then
                If CurrentLink.Destination IsNot Nothing Then
                    CurrentLink.Destination.ResetCashedValues(True, AlreadyResetObjects)
                    ' Only the first link with a destination is reset.
                    Exit For
                End If
            End If
        Next
        _CashedShowDrillHolePatternPropertyDefinition = Nothing
        _CashedShowDimensionsPropertyDefinition = Nothing
        _CashedPartialLayoutViewPropertyDefinition = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Unlike ResetCashedValues, every matching link is visited. The block is reset with
    ''' SkipParentReset True and the shared set of objects already reset.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        For Each CurrentLink As VeltaNoRelationalLink In _RelationalLinks.List
            If CurrentLink.CardinalityRule IsNot Nothing AndAlso CurrentLink.CardinalityRule.Name = "LayoutReprentationOf" Then
                Dim LinkedObject As VeltaNoLayoutBlock = TryCast(CurrentLink.GetLinkedObject(Me), VeltaNoLayoutBlock)
                If LinkedObject IsNot Nothing Then LinkedObject.ResetGraphicalCashes(True, AlreadyResetObjects)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Compares by reference, so only the option whose cached definition is the very definition
    ''' passed in is cleared.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedShowDrillHolePatternPropertyDefinition Then _CashedShowDrillHolePatternPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedShowDimensionsPropertyDefinition Then _CashedShowDimensionsPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedPartialLayoutViewPropertyDefinition Then _CashedPartialLayoutViewPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Clearing the block cache makes RepresentationOf query the links again on its next read. Each
    ''' linked object then gets its cached values reset with children.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False
        _CashedRepresentationOf = Nothing
        For Each CurrentLink As VeltaNoRelationalLink In _RelationalLinks.List
            If CurrentLink.CardinalityRule IsNot Nothing AndAlso CurrentLink.CardinalityRule.Name = "LayoutReprentationOf" Then
                Dim LinkedObject As VeltaNoObject = CurrentLink.GetLinkedObject(Me)
                If LinkedObject IsNot Nothing Then LinkedObject.ResetCashedValues(True, AlreadyResetObjects)
            End If
        Next
        Return True
    End Function

#End Region

#Region "New draw as graphical object"

    ''' <summary>
    ''' Base drawing runs first. In partial view the clip is narrowed to the displayed rectangle;
    ''' otherwise the block contour is drawn when the block asks for it. Then the block itself is
    ''' drawn on the chosen layer, and the clip is cleared again in partial view.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'Loosen up the context
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

        If RepresentationOf Is Nothing Then Exit Sub
        If RepresentationOf Is Nothing Then Exit Sub

        If PartialLayoutView Then
            Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
            Dim res As Single
            GetScaleFactors(Context, ZoomRatio, res, ConsiderScale)
            Dim RectangleGraphicsPath As New Drawing2D.GraphicsPath
            RectangleGraphicsPath.AddRectangle(DisplayedArea)
            Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
            ' The drawing-area offset is brought back to unzoomed units. Example: X 100 at
            ' ZoomRatio 2 gives 50. CInt rounds to the nearest integer, with halves going to the
            ' even one.
            Dim ClipContextXOffset As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim ClipContextYOffset As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim ClipContextOffset As New Point(ClipContextXOffset, ClipContextYOffset)
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim ScaledRectanglegraphicPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(RectangleGraphicsPath, res, ZoomRatio, ContextAngle, ContextPosition, ClipContextOffset)
            ScaledRectanglegraphicPath = GetPathOffSetted(ScaledRectanglegraphicPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)
            Using ClipRegion As New Region(ScaledRectanglegraphicPath)
                ' Intersect keeps any clip already set on the Graphics, so drawing is limited to
                ' both areas.
                GraphicalDisplayGraphics.SetClip(ClipRegion, Drawing2D.CombineMode.Intersect)
            End Using
            ScaledRectanglegraphicPath.Dispose()
            RectangleGraphicsPath.Dispose()
        End If


        ' In partial view the contour is skipped and the clip above outlines the cropped area
        ' instead.
        If RepresentationOf.DrawContour AndAlso Not PartialLayoutView Then
            Dim RectangleGraphicsPath As New Drawing2D.GraphicsPath
            RectangleGraphicsPath.AddRectangle(DisplayedArea)
            'When using constructionPoints, you have to considerere the representation angle
            'When the construction point is not activated, this angle is taken into account by the representation itself and infact, the context angle is egal to the source angle. So, adding the result to the source angle would result to a double count of this angle.
            Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
            Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
            Dim res As Single
            GetScaleFactors(Context, ZoomRatio, res, ConsiderScale)

            Dim ClipContextXOffset As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim ClipContextYOffset As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim ClipContextOffset As New Point(ClipContextXOffset, ClipContextYOffset)
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim ScaledRectanglegraphicPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(RectangleGraphicsPath, res, ZoomRatio, ContextAngle, ContextPosition, ClipContextOffset)
            ScaledRectanglegraphicPath = GetPathOffSetted(ScaledRectanglegraphicPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)
            ' The pen comes from the block, given the zoom and context, so the contour follows the
            ' block's own style.
            GraphicalDisplayGraphics.DrawPath(RepresentationOf.ContourPen(ZoomRatio, Context), ScaledRectanglegraphicPath)
            ScaledRectanglegraphicPath.Dispose()
        End If

        ' The block is appended to Context before the call, so DrawFromInstance receives a chain
        ' ending with the block.
        Context.Add(RepresentationOf, "")
        ' ActiveLayer picks main view or drill hole pattern, and ShowDimensions, passed last,
        ' decides whether dimensions are drawn.
        RepresentationOf.DrawFromInstance(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ActiveLayer, DrawingAreaOffSet, True, 0, 1, Nothing, MarginOffSet, False, True, ShowDimensions)

        ' ResetClip removes every clip on the Graphics, not just the area added above.
        If PartialLayoutView Then
            GraphicalDisplayGraphics.ResetClip()
        End If
    End Sub

    ''' <summary>
    ''' Nothing is drawn for the highlighted state.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

    End Sub

    ''' <summary>
    ''' Fills the displayed rectangle, moved the same way Draw moves it, with the caller's brush if
    ''' one is given. Otherwise it uses the block's highlighted brush for BackColor. Nothing is
    ''' drawn when no block is linked.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        If RepresentationOf Is Nothing Then Exit Sub
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim RectangleGraphicsPath As New Drawing2D.GraphicsPath
        RectangleGraphicsPath.AddRectangle(DisplayedArea)
        'When using constructionPoints, you have to considerere the representation angle
        'When the construction point is not activated, this angle is taken into account by the representation itself and infact, the context angle is egal to the source angle. So, adding the result to the source angle would result to a double count of this angle.
        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        Dim res As Single
        GetScaleFactors(Context, ZoomRatio, res, ConsiderScale)

        Dim ClipContextXOffset As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim ClipContextYOffset As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim ClipContextOffset As New Point(ClipContextXOffset, ClipContextYOffset)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim ScaledRectanglegraphicPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(RectangleGraphicsPath, res, ZoomRatio, ContextAngle, ContextPosition, ClipContextOffset)
        ScaledRectanglegraphicPath = GetPathOffSetted(ScaledRectanglegraphicPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)

        Dim BrushToUse As SolidBrush
        If BrushForHighlight Is Nothing Then BrushToUse = RepresentationOf.HighlightedBrush(BackColor) Else BrushToUse = BrushForHighlight
        GraphicalDisplayGraphics.FillPath(BrushToUse, ScaledRectanglegraphicPath)
        ScaledRectanglegraphicPath.Dispose()
        RectangleGraphicsPath.Dispose()
    End Sub

    ''' <summary>
    ''' Draws nothing unless the block and its ParentWorkObject exist. The selection frame is the
    ''' displayed rectangle drawn twice, solid pen first and dashed pen over it. In partial view the
    ''' sizing handles are added, except while a construction point is being dragged.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        If RepresentationOf Is Nothing Then Exit Sub
        If RepresentationOf.ParentWorkObject Is Nothing Then Exit Sub
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim RectangleGraphicsPath As New Drawing2D.GraphicsPath
        RectangleGraphicsPath.AddRectangle(GetDisplayedArea())
        'When using constructionPoints, you have to considerere the representation angle
        'When the construction point is not activated, this angle is taken into account by the representation itself and infact, the context angle is egal to the source angle. So, adding the result to the source angle would result to a double count of this angle.
        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        Dim res As Single
        GetScaleFactors(Context, ZoomRatio, res, ConsiderScale)

        Dim ClipContextXOffset As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim ClipContextYOffset As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim ClipContextOffset As New Point(ClipContextXOffset, ClipContextYOffset)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim ScaledRectanglegraphicPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(RectangleGraphicsPath, res, ZoomRatio, ContextAngle, ContextPosition, ClipContextOffset)
        ScaledRectanglegraphicPath = GetPathOffSetted(ScaledRectanglegraphicPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)

        GraphicalDisplayGraphics.DrawPath(RepresentationOf.DirectSelectionSolidPen(BackColor), ScaledRectanglegraphicPath)
        GraphicalDisplayGraphics.DrawPath(RepresentationOf.DirectSelectionDashPen(BackColor), ScaledRectanglegraphicPath)
        ScaledRectanglegraphicPath.Dispose()

        ' The handles are hidden while the object is redrawn during a construction point drag.
        If PartialLayoutView AndAlso Not VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint Then
            For Each SizingHandle As VeltaNoSizingHandle In SizingHandles.List
                Dim NewContext As New VeltaNoDictionary(Context)
                ' The handle is appended to its own copy of the context so its drawing sees a
                ' chain ending with itself.
                NewContext.Add(SizingHandle, "")
                SizingHandle.DrawSelected(NewContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, True, True, True, 0, 1, Nothing, MarginOffSet)
            Next
        End If
    End Sub

#End Region

#Region "Format painter paste"
    ''' <summary>
    ''' Format painter paste leaves this object unchanged.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)

    End Sub
#End Region

    ''' <summary>
    ''' Starts from the block's area, or an all-zero rectangle when there is no block. In partial
    ''' view it crops the area to the two sizing handles and, while one handle is being dragged,
    ''' adds the live mouse delta so the frame follows the mouse before the handle is stored.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim BlockArea As Rectangle = New Rectangle
        If RepresentationOf IsNot Nothing Then BlockArea = RepresentationOf.DisplayedArea

        If PartialLayoutView Then
            ' Both handles are offsets from the block's origin, so width and height are the
            ' distance between the two handles. Example: a block at (10, 20) with
            ' lower-left (5, 5) and top-right (100, 80) gives X 15, Y 25, width 95, height 75.
            BlockArea.X += LowerLeftSizingHandle.StoredPosition.X
            BlockArea.Y += LowerLeftSizingHandle.StoredPosition.Y
            BlockArea.Width = TopRightSizingHandle.StoredPosition.X - LowerLeftSizingHandle.StoredPosition.X
            BlockArea.Height = TopRightSizingHandle.StoredPosition.Y - LowerLeftSizingHandle.StoredPosition.Y

            ' The mouse delta is divided by the scale to get object units. Dragging lower-left
            ' moves the origin and shrinks the size by the same amount, which keeps the top-right
            ' corner fixed. Example: delta (20, 10) at scale 2 gives X +10, width -10, Y +5 and
            ' height -5.
            If VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is LowerLeftSizingHandle Then
                BlockArea.X += CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.X / Scale(1))
                BlockArea.Width -= CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.X / Scale(1))
                BlockArea.Y += CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.Y / Scale(1))
                BlockArea.Height -= CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.Y / Scale(1))

            ElseIf VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is TopRightSizingHandle Then
                ' Dragging top-right changes only the size. Example: delta (20, 10) at scale 2
                ' gives width +10 and height +5.
                BlockArea.Width += CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.X / Scale(1))
                BlockArea.Height += CInt(VeltaNoConstructionPoint.ConstructionPointMouseDelta.Y / Scale(1))
            End If
        End If
        Return BlockArea
    End Function

#Region "Things that deserve no implementation at all"
    ''' <summary>
    ''' Me is pushed onto the context. If Me is the element asked for, a copy of the chain is
    ''' recorded; otherwise the search goes on into the block. Me is popped before returning, so the
    ''' caller's context ends as it began.
    ''' </summary>
    Public Overrides Function GetGraphicalContextForObject(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, Optional ByVal CurrentContext As VeltaNoDictionary = Nothing, Optional ByVal ExistingContexts As System.Collections.Generic.List(Of VeltaNoDictionary) = Nothing) As System.Collections.Generic.List(Of VeltaNoDictionary)
        If ExistingContexts Is Nothing Then ExistingContexts = New List(Of VeltaNoDictionary)
        If CurrentContext Is Nothing Then CurrentContext = New VeltaNoDictionary
        CurrentContext.Add(Me, "") 'Because the construction point for example is not contained in this context
        If SourceGraphicalElement Is Me Then
            ' A copy is stored because CurrentContext is modified again right after, when Me is
            ' removed.
            ExistingContexts.Add(New VeltaNoDictionary(CurrentContext)) 'Because from now we shall free the current context from the containing object
        Else
            If RepresentationOf IsNot Nothing Then
                ExistingContexts = RepresentationOf.GetGraphicalContextForObject(SourceGraphicalElement, CurrentContext, ExistingContexts)
            End If
        End If
        CurrentContext.Remove(Me)
        Return ExistingContexts
    End Function

    ''' <summary>
    ''' Returns the corners of the displayed rectangle after rotation by Angle and scaling by
    ''' Scale(1), both about (0, 0), and then moved by Position. No block, or any exception, gives
    ''' an empty list.
    ''' </summary>
    Protected Function GetDisplayedAreaCornersPointList(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal Position As Point = Nothing) As List(Of Point)
        Dim PointList As New List(Of Point)
        If RepresentationOf Is Nothing Then Return PointList
        Try
            Using RectangleGraphicsPath As New GraphicsPath
                RectangleGraphicsPath.AddRectangle(DisplayedArea)
                Using NeverScaledAndRotationTransform As New Matrix
                    ' Rotation is applied before scaling. Both transforms work about the origin,
                    ' so the corners stay relative to the object origin until the Offset below.
                    NeverScaledAndRotationTransform.Rotate(Angle(Nothing))
                    RectangleGraphicsPath.Transform(NeverScaledAndRotationTransform)

                    Using ZoommatrixTransform As New Matrix
                        ZoommatrixTransform.Scale(Scale(1), Scale(1))
                        RectangleGraphicsPath.Transform(ZoommatrixTransform)

                        For Each CurrentPoint As PointF In RectangleGraphicsPath.PathPoints
                            ' CInt rounds each transformed coordinate to the nearest integer.
                            Dim NewPoint As Point = New Point(CInt(CurrentPoint.X), CInt(CurrentPoint.Y))
                            NewPoint.Offset(Position)
                            PointList.Add(NewPoint)
                        Next
                    End Using
                End Using
            End Using
        Catch ex As Exception
            PointList = New List(Of Point)
        End Try
        Return PointList
    End Function

#Region "Selection area hit"
    ''' <summary>
    ''' Counts how many displayed corners fall inside the selection area. With a negative width, the
    ''' first corner inside yields Partial. Otherwise all four corners are needed for Complete. Any
    ''' other outcome tests the text objects inside and returns None.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults
        'Loosen up the context
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)
        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList
        Dim HitCount As Integer
        Try
            For Each Point As System.Drawing.Point In GetDisplayedAreaCornersPointList(CurrentGraphicalElement, GetContextPosition(CurrentGraphicalElement, False, True, 0))
                If IsPointWithinSelectionArea(Point, SelectionArea) Then
                    HitCount += 1
                    ' With a negative width, one corner is enough; the context is recorded before
                    ' returning.
                    If SelectionArea.Width < 0 Then
                        AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                        Return SelectionAreaResults.Partial
                    End If
                End If
            Next
            ' Four is the corner count that AddRectangle produces, so Complete means the whole
            ' rectangle is inside.
            If HitCount = 4 Then
                AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                Return SelectionAreaResults.Complete
            End If

            'Then go down in the hierarchy and give hit basd on the text objects
            For Each GraphicalContent As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
                Dim GraphicalContentTextObject As VeltaNoTextObject = TryCast(GraphicalContent, VeltaNoTextObject)
                If GraphicalContentTextObject IsNot Nothing Then
                    'First, fill in the context with the current text object
                    Dim NewGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                    NewGraphicalContext.Add(GraphicalContentTextObject, "")
                    GraphicalContentTextObject.SelectionAreaHitTest(NewGraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                End If
            Next
        Catch ex As Exception
        End Try
        Return SelectionAreaResults.None
    End Function

#End Region

    ''' <summary>
    ''' Nothing is built as the positioned path for any purpose.
    ''' </summary>
    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes) 'Create a Position graphics path
        'So far, it's empty as we do not need it
    End Sub

#End Region

#Region "Ribbon item creation"
    ''' <summary>
    ''' Adds three sections to the Home tab of the base template: the two view buttons, show
    ''' dimensions and partial layout. Each item's status is set from the current option value. The
    ''' function-call strings given here must match the cases in ExecuteFunctionCall.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        'Create the new tabs
        Dim LayoutHomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        'Create the new sections
        Dim LayoutViewSection As VeltaNoRibbonTabSection = LayoutHomeTab.GetOrCreateSection("Layout views", "")
        ' The two view buttons are kept as a pair: SetViewRibbonItemStatuses makes exactly one of
        ' them active.
        Dim ActivateMainViewRadioButton As VeltaNoRibbonItem = LayoutViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "LayoutMainView", VeltaNoRibbonItem.Sizes.Large, "Activate main view", Me, "ActivateMainviewLayerFromRibbonItem", False, True, Nothing, False, "")
        Dim ActivateDrillHolePatternRadioButton As VeltaNoRibbonItem = LayoutViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "DrillHolePattern", VeltaNoRibbonItem.Sizes.Large, "Activate drill hole pattern view", Me, "ActivateDrillHolePatternLayerFromRibbonItem", False, True, Nothing, False, "")
        SetViewRibbonItemStatuses(ActivateMainViewRadioButton, ActivateDrillHolePatternRadioButton)


        Dim DimensionsSection As VeltaNoRibbonTabSection = LayoutHomeTab.GetOrCreateSection("Dimensions view", "")
        ' The function call "ShowDimensions" is the string ExecuteFunctionCall matches for this
        ' item.
        Dim ShowDimensionsItem As VeltaNoRibbonItem = DimensionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ShowDimensions", VeltaNoRibbonItem.Sizes.Large, "Show dimensions", Me, "ShowDimensions", True, True, Nothing, False, "")
        SetShowDimensionItemStatus(ShowDimensionsItem)

        Dim PartialSection As VeltaNoRibbonTabSection = LayoutHomeTab.GetOrCreateSection("Partial layout", "")
        ' The same constant cstPartialLayoutView names this item's function call and the matching
        ' case in ExecuteFunctionCall.
        Dim PartialLayoutItem As VeltaNoRibbonItem = PartialSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "PartialLayout", VeltaNoRibbonItem.Sizes.Large, "Partial layout view", Me, cstPartialLayoutView, True, True, Nothing, False, "")
        SetPartialItemStatus(PartialLayoutItem)

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Active when partial layout view is on, and Inactive otherwise.
    ''' </summary>
    Private Sub SetPartialItemStatus(ByVal PartialLayoutItem As VeltaNoRibbonItem)
        Select Case PartialLayoutView
            Case True
                PartialLayoutItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case False
                PartialLayoutItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

    Private Sub SetShowDimensionItemStatus(ByVal ShowDimensionItem As VeltaNoRibbonItem)
        Select Case ShowDimensions
            Case True
                ShowDimensionItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case False
                ShowDimensionItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

    ''' <summary>
    ''' Drill hole pattern on makes the drill hole button active and the main view button inactive;
    ''' off does the reverse.
    ''' </summary>
    Private Sub SetViewRibbonItemStatuses(ByVal MainViewRibbonItem As VeltaNoRibbonItem, ByVal DrillHoleRibbonItem As VeltaNoRibbonItem)
        Select Case ShowDrillHolePattern
            Case True
                MainViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                DrillHoleRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case False
                MainViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
                DrillHoleRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

#End Region

#Region "Execute ribbon function call"
    ''' <summary>
    ''' Routes each ribbon call by its FunctionCall string, and each handler reads the item's Status
    ''' to choose the new value. Unknown calls go to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case "ActivateMainviewLayerFromRibbonItem"
                ShowOrHideMainView(RibbonItem)
            Case "ActivateDrillHolePatternLayerFromRibbonItem"
                ShowOrHideDrillHolePattern(RibbonItem)
            Case "ShowDimensions"
                ShowOrHideDimensions(RibbonItem)
            Case cstPartialLayoutView
                SetPartialLayout(RibbonItem)

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' Active turns partial view on; any other status turns it off.
    ''' </summary>
    Private Sub SetPartialLayout(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                PartialLayoutView = True
            Case Else
                PartialLayoutView = False
        End Select
    End Sub

    Private Sub ShowOrHideDimensions(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                ShowDimensions = True
            Case Else
                ShowDimensions = False
        End Select
    End Sub
    Private Sub ShowOrHideDrillHolePattern(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                ShowDrillHolePattern = True
            Case Else
                ShowDrillHolePattern = False
        End Select
    End Sub
    ''' <summary>
    ''' This is the reverse mapping: an active main view button turns the drill hole pattern off,
    ''' and any other status turns it on.
    ''' </summary>
    Private Sub ShowOrHideMainView(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                ShowDrillHolePattern = False
            Case Else
                ShowDrillHolePattern = True
        End Select
    End Sub

#End Region

#Region "Documentation"

#Region "Export"
    ''' <summary>
    ''' Without a block, the incoming list is returned unchanged, possibly Nothing, because the list
    ''' is created only after this check. When not printable, the list is returned as it is.
    ''' Otherwise the block exports itself, or in partial view an image is exported. Exceptions are
    ''' swallowed and the list is returned as it stood.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        If RepresentationOf Is Nothing Then Return AlreadyExportedObjects
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        If Not Printable Then Return AlreadyExportedObjects
        Try
            If Not PartialLayoutView Then
                Dim NewGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                NewGraphicalContext.Add(RepresentationOf, "")
                ' The context copy ends with the block, as in Draw, and ShowDimensions controls
                ' whether dimensions are exported.
                AlreadyExportedObjects = RepresentationOf.GetExportedObjectsFromInstance(NewGraphicalContext, AlreadyExportedObjects, ShowDimensions)
            Else
                AlreadyExportedObjects = ExportAsImageObject(GraphicalContext, AlreadyExportedObjects)
            End If


        Catch ex As Exception

        End Try

        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Renders this object into a bitmap of the scaled displayed size and saves it as TmpImage.png
    ''' in the images folder. It then adds an exported image placed at the stored position plus the
    ''' scaled area origin. Every call uses the same file name, so each export replaces the previous
    ''' file.
    ''' </summary>
    Private Function ExportAsImageObject(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        If RepresentationOf Is Nothing Then Return AlreadyExportedObjects
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        Try
            'Create a tmp image file with this object
            Dim TmpImageFileName As String = Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & "TmpImage.png"
            'Create the physical image
            Dim Width As Integer = CInt(DisplayedArea.Width * Scale(1))
            Dim Height As Integer = CInt(DisplayedArea.Height * Scale(1))
            ' Example: an area of 200 by 100 at scale 1.5 gives a 300 by 150 bitmap. A width or
            ' height of zero makes the Bitmap constructor throw, and the Catch below then adds
            ' nothing.
            Using NewImage As New Bitmap(Width, Height)
                Using NewGraphicsImageObject As Graphics = Graphics.FromImage(NewImage)
                    NewGraphicsImageObject.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                    ' The offset moves the object's area origin to bitmap (0, 0). Example: stored
                    ' position (50, 40), area origin (10, 20) and scale 1 give an offset of (-60,
                    ' -60).
                    Dim OffSet As New Point(0 - CInt(DisplayedArea.X * Scale(1)), 0 - CInt(DisplayedArea.Y * Scale(1)))
                    OffSet.Offset(New Point(0 - Position.StoredPosition.X, 0 - Position.StoredPosition.Y))

                    'Then draw the object
                    Draw(GraphicalContext, NewGraphicsImageObject, 1, False, Color.White, OffSet, True, False, False, 1, Nothing, Nothing)

                    'Now saving it
                    If File.Exists(TmpImageFileName) Then
                        File.Delete(TmpImageFileName)
                    End If
                    ' Rotate180FlipX gives the same result as a vertical flip, so the saved image
                    ' is upside down compared with the drawing.
                    NewImage.RotateFlip(RotateFlipType.Rotate180FlipX)
                    NewImage.Save(TmpImageFileName, Imaging.ImageFormat.Png)
                End Using
            End Using
            'Then create the ExportedImageObject object

            Dim VertixList As New List(Of Point)
            ' The vertex is the reverse of the drawing offset: the stored position plus the scaled
            ' area origin.
            Dim VertixPosition As Point = Position.StoredPosition
            VertixPosition.Offset(New Point(CInt(DisplayedArea.X * Scale(1)), CInt(DisplayedArea.Y * Scale(1))))
            VertixList.Add(VertixPosition)
            Dim NewExportedImage As New VeltaNoExportedImageObject(VertixList, Width, Height, 0, TmpImageFileName)
            AlreadyExportedObjects.Add(NewExportedImage)
        Catch
        End Try
        Return AlreadyExportedObjects
    End Function

#End Region

#Region "Navigate"
    ''' <summary>
    ''' Navigation goes to the block's parent work object, with Me passed as the source. Without a
    ''' block or parent, nothing happens.
    ''' </summary>
    Public Overrides Sub Navigate(Optional ByVal SourceBlock As VeltaNoGraphicalElement = Nothing)
        If RepresentationOf IsNot Nothing AndAlso RepresentationOf.ParentWorkObject IsNot Nothing Then RepresentationOf.ParentWorkObject.Navigate(Me)

    End Sub

#End Region

#End Region

#Region "Value changed"
    ''' <summary>
    ''' After the base handling, a change to any of the three option properties rebuilds the ribbon
    ''' and refreshes the GUIs, but only when a UI is active and the environment is not loading. The
    ''' names compared must match the names used in the [Class] lookups.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        ' Value holders that are not properties are ignored after the base call.
        Dim prop As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If prop IsNot Nothing Then
            If prop.Name = "Show dimensions" Then
                If Session.ActiveUI IsNot Nothing AndAlso Not VeltaNoEnvironment.EnvironmentLoading Then
                    Session.ActiveUI.SetRibbon()
                    Session.RefreshGUIs()
                End If
            End If
            If prop.Name = "Show drillhole pattern" Then
                If Session.ActiveUI IsNot Nothing AndAlso Not VeltaNoEnvironment.EnvironmentLoading Then
                    Session.ActiveUI.SetRibbon()
                    Session.RefreshGUIs()
                End If
            End If
            ' Partial view changes the displayed area, so cached values are reset, without
            ' children, before the ribbon and GUIs are refreshed.
            If prop.Name = "Partial layout view" Then
                If Session.ActiveUI IsNot Nothing AndAlso Not VeltaNoEnvironment.EnvironmentLoading Then
                    'We need to throw away all cashes and results
                    ResetCashedValues(False)
                    Session.ActiveUI.SetRibbon()
                    Session.RefreshGUIs()
                End If
            End If
        End If
    End Sub
#End Region


End Class
