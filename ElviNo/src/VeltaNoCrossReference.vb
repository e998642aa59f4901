''' <summary>
''' Shows, in place of its own text, the sheet positions of the objects it cross-refers to, one
''' label per line, and exports them the same way. GetCrossrefConnectionPointGroups gathers the
''' targets from one of two sources: the parent VeltaNoOPR's linked objects, or the cross-reference
''' work blocks of the parent work block's represented work object. It sorts them into per-class
''' buckets and caches the result until ResetCashedValues clears it. Draw and GetExportedObjects
''' then set Value to each label in turn, reset cached values, emit the label at a stacked offset,
''' and restore the bracketed class-name placeholder. Drawing records the stacked area in
''' ProcessedDisplayedArea, which HitTest and DrawMouseOver use as the outline.
''' </summary>
Public Class VeltaNoCrossReference
    Inherits VeltaNoTextObject
#Region " Constructor(s) & Destructor and related function(s)."

    ''' <summary>
    ''' This sub creates a VeltaNoCrossReference object.
    ''' </summary>
    ''' <remarks>
    ''' Must ONLY be called as part of an object load (i. e. from a stream).
    ''' </remarks>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        ' Only sets up base state; no ObjectChildAdded event is raised here, unlike the
        ' constructor that takes a parent and a position.
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Passes True for the base's FromDerivedClass argument and raises ObjectChildAdded itself
    ''' unless a further derived class says it will. The base always receives the text "Cross
    ''' Reference", not TextValue.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject, TextValue As String, Position As Point, Optional Fontsize As Integer = 10, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "Cross Reference", Position, Fontsize, IsSystem, [ReadOnly], True)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    ''' <summary>
    ''' Starts with the placeholder label "[class name]" and, by default, InCreation True, which
    ''' makes Draw return without drawing anything while the flag stays True.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject, Optional InCreation As Boolean = True)
        MyBase.New(Parent, "Cross Reference")

        'The content is filled when the VeltaNoCrossReference is created and configured by the user.
        _Value = "[" & [Class].Name & "]"

        _InCreation = InCreation
    End Sub

#End Region
#Region "Properties"

    Private _CashedParentOPR As VeltaNoOPR
    ''' <summary>
    ''' Cached TryCast of Parent; when Parent is not a VeltaNoOPR the cache stays Nothing, so the
    ''' cast is repeated on each read. ResetCashedValues clears it so a changed parent is read
    ''' again.
    ''' </summary>
    Public ReadOnly Property ParentOPR As VeltaNoOPR
        Get
            If _CashedParentOPR Is Nothing Then
                _CashedParentOPR = TryCast(Parent, VeltaNoOPR)
            End If
            Return _CashedParentOPR
        End Get
    End Property

    Private _CashedParentWorkBlock As VeltaNoWorkBlock
    ''' <summary>
    ''' Same caching as ParentOPR, for a VeltaNoWorkBlock parent; Nothing here together with Nothing
    ''' from ParentOPR means the object has no cross-reference source.
    ''' </summary>
    Public ReadOnly Property ParentWorkBlock As VeltaNoWorkBlock
        Get
            If _CashedParentWorkBlock Is Nothing Then
                _CashedParentWorkBlock = TryCast(Parent, VeltaNoWorkBlock)
            End If
            Return _CashedParentWorkBlock
        End Get
    End Property

    Private _Value As String = cstCrossReferenceInitialValue

    ''' <summary>
    ''' ProcessQuery is not used. A Nothing stored by the setter is replaced with the initial
    ''' constant on the next read, so readers never get Nothing. Draw and export overwrite this
    ''' value once per label and then set it back to the placeholder.
    ''' </summary>
    Public Overrides Property Value(Optional ProcessQuery As Boolean = True) As String
        Get
            If _Value Is Nothing Then
                _Value = cstCrossReferenceInitialValue
            End If

            Return _Value
        End Get
        Set(ByVal Value As String)
            _Value = Value
        End Set
    End Property

    Private _CashedType As VeltaNoClass
    Private _TypeCashed As Boolean = False

    ''' <summary>
    ''' Resolves the "Type" setting of this object's class as a hierarchical path through the
    ''' Session and keeps the result only if it is a VeltaNoClass. _TypeCashed, not the cached
    ''' value, marks the lookup as done, so a Nothing result is also cached until ResetCashedValues
    ''' clears the flag. Nothing means any connection point group is accepted.
    ''' </summary>
    Private ReadOnly Property Type As VeltaNoClass
        Get
            If Not _TypeCashed Then
                _CashedType = Nothing

                _CashedType = TryCast(Session.GetObjectByHierarchicalPath([Class]("Type").GetValue(Me)), VeltaNoClass)
                _TypeCashed = True
            End If

            Return _CashedType
        End Get
    End Property

    Private Property _CashedConnectionPointGroupsByClass As Dictionary(Of VeltaNoClass, List(Of VeltaNoBaseObject))
    ''' <summary>
    ''' Builds, once per instance, an empty bucket for the "OPR" class and its direct subclasses and
    ''' for the "Connection point group" class and all its subclasses; a root missing from the
    ''' Environment just skips its set. Dictionary.Add throws on a repeated key, so the two sets
    ''' must not share a class. ResetCashedValues never drops these buckets;
    ''' GetCrossrefConnectionPointGroups empties and refills them and may add buckets for work block
    ''' classes.
    ''' </summary>
    Private ReadOnly Property ConnectionPointGroupsByClass As Dictionary(Of VeltaNoClass, List(Of VeltaNoBaseObject))
        Get
            If _CashedConnectionPointGroupsByClass Is Nothing Then
                _CashedConnectionPointGroupsByClass = New Dictionary(Of VeltaNoClass, List(Of VeltaNoBaseObject))

                Dim CrooOPRClass As VeltaNoClass = Environment.GetClassByName("OPR")
                If CrooOPRClass IsNot Nothing Then
                    _CashedConnectionPointGroupsByClass.Add(CrooOPRClass, New List(Of ElviNo.VeltaNoBaseObject))
                    For Each CrooOPRSubclass As VeltaNoClass In CrooOPRClass.SubClasses.List
                        _CashedConnectionPointGroupsByClass.Add(CrooOPRSubclass, New List(Of ElviNo.VeltaNoBaseObject))
                    Next
                End If

                Dim CCPGParentClass = Environment.GetClassByName("Connection point group")
                If CCPGParentClass IsNot Nothing Then
                    _CashedConnectionPointGroupsByClass.Add(CCPGParentClass, New List(Of VeltaNoBaseObject))
                    For Each CCPGChildClass As VeltaNoClass In CCPGParentClass.AllSubClasses.List
                        _CashedConnectionPointGroupsByClass.Add(CCPGChildClass, New List(Of VeltaNoBaseObject))
                    Next
                End If
            End If

            Return _CashedConnectionPointGroupsByClass
        End Get
    End Property

    ''' <summary>
    ''' -1 means not yet measured. The first measured single-line height is used as the stacking
    ''' step. Each draw and export sets it back to -1, so it follows the text's current size.
    ''' </summary>
    Private _CashedCrossrefPositionOffSet As Integer = -1
    ''' <summary>
    ''' The first read after a reset takes the current DisplayedArea.Height. In Draw that happens
    ''' while computing the first line's offset, after Value already holds the first label.
    ''' </summary>
    Private ReadOnly Property CrossrefPositionOffSet As Integer
        Get
            If _CashedCrossrefPositionOffSet = -1 Then
                _CashedCrossrefPositionOffSet = DisplayedArea.Height
            End If

            Return _CashedCrossrefPositionOffSet
        End Get
    End Property

    Private _ProcessedDisplayedArea As Rectangle
    ''' <summary>
    ''' An empty rectangle means no stacked area has been recorded, so the plain DisplayedArea is
    ''' used instead. Draw and export set it to Nothing (empty) before stacking, so a draw that
    ''' emits no line leaves this fallback in place.
    ''' </summary>
    Private Property ProcessedDisplayedArea As Rectangle
        Get
            If _ProcessedDisplayedArea.IsEmpty() Then
                Return DisplayedArea
            Else
                Return _ProcessedDisplayedArea
            End If
        End Get
        Set(value As Rectangle)
            _ProcessedDisplayedArea = value
        End Set
    End Property

    ''' <summary>
    ''' Hit-tests against the stacked outline from the last draw rather than against a single line.
    ''' Returns Nothing when the object is hidden, has no construction points, or has no targets
    ''' while ShowEmptyAttributeNames is off. Context.List(0) must be a VeltaNoGraphicalElement,
    ''' whose Scale feeds the margin offset.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, AbsoluteMousePosition As Point, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, SelectedObjects As VeltaNoSelectedUIItemList, Optional ConsiderScale As Boolean = True, Optional SurfaceTest As Boolean = False, Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        Dim CurrentBlock As VeltaNoGraphicalElement = DirectCast(Context.List(0), VeltaNoGraphicalElement)

        If Not Displayed Then Return Nothing 'If this VeltaNoTextObject is not visible 
        If Me.ConstructionPoints.Count = 0 Then Return Nothing 'If this VeltaNoTextObject has no associated Construction Points.
        If CrossRefConnectionPointGroups.Count = 0 And (Not ShowEmptyAttributeNames) Then Return Nothing

        Dim HitTestResult As VeltaNoGraphicalElement = Nothing
        Dim CurrentOffset As Point = GetCurrentOffset(1)
        Dim CurrentContextAngle As Integer = GetContextAngle(Context)
        Dim InternalZoomRatio As Single
        ' With a parent and ConsiderScale, the outline is scaled by the combined scale of this
        ' object and its parents times the zoom; a combined 0.5 at zoom 2 gives 1. Otherwise the
        ' zoom alone is used.
        If ParentGraphicalElement IsNot Nothing And ConsiderScale = True Then
            InternalZoomRatio = GetCombinedScalesEx() * ZoomRatio 'includes the Scale Factor of this object and all its parents.
        Else
            InternalZoomRatio = ZoomRatio
        End If
        Dim CurrentContextPosition As Point = GetContextPosition(Context)
        Dim CurrentPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(GetProcessedContourPath, InternalZoomRatio, ZoomRatio, CurrentContextAngle, CurrentContextPosition)
        CurrentPath = GetPathOffSetted(CurrentPath, ZoomRatio * CurrentBlock.Scale, MarginOffSet)

        If CurrentPath.IsVisible(AbsoluteMousePosition) Then
            HitTestResult = Me
        End If

        CurrentPath.Dispose()
        Return HitTestResult
    End Function

    Public Overrides ReadOnly Property IsNavigationalObject As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Delegates to the parent graphical block. Returns an empty dictionary when there is no parent
    ''' block or it is not navigational, and otherwise the parent's own navigation objects.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim ReturnedList As New VeltaNoDictionary

            If ParentGraphicalBlock Is Nothing Then Return ReturnedList

            If ParentGraphicalBlock.IsNavigationalObject Then
                ReturnedList = ParentGraphicalBlock.NavigationObjects
            End If

            Return ReturnedList
        End Get
    End Property

    Private _CashedCrossRefConnectionPointGroups As List(Of VeltaNoBaseObject) = Nothing
    ''' <summary>
    ''' Computed on first read and reused until ResetCashedValues sets it to Nothing. Draw resets it
    ''' after each label, but its For Each keeps enumerating the list it started with, because each
    ''' computation returns a fresh list.
    ''' </summary>
    Private ReadOnly Property CrossRefConnectionPointGroups As List(Of VeltaNoBaseObject)
        Get
            If _CashedCrossRefConnectionPointGroups Is Nothing Then
                _CashedCrossRefConnectionPointGroups = GetCrossrefConnectionPointGroups()
            End If

            Return _CashedCrossRefConnectionPointGroups
        End Get
    End Property

    ''' <summary>
    ''' Empties every bucket, fills the buckets from one of two sources, then flattens them into a
    ''' new list. A VeltaNoOPR parent contributes its linked objects. Otherwise the parent work
    ''' block's represented work object supplies its cross-reference work blocks. With no parent
    ''' work block or no represented work object, an empty list is returned.
    ''' </summary>
    Private Function GetCrossrefConnectionPointGroups() As List(Of VeltaNoBaseObject)
        Dim ReturnedList As New List(Of VeltaNoBaseObject)

        For Each AKeyValuePair In ConnectionPointGroupsByClass
            ConnectionPointGroupsByClass(AKeyValuePair.Key).Clear()
        Next

        If ParentOPR IsNot Nothing Then
            Dim ParentOPRSelfConnectionPointGroups As List(Of VeltaNoObject) = ParentOPR.GetLinkedObjects
            If ParentOPRSelfConnectionPointGroups.Count > 0 Then
                ' The indexer throws KeyNotFoundException unless the parent's class is the "OPR"
                ' class or one of its direct subclasses, the only OPR keys the buckets hold.
                ConnectionPointGroupsByClass(ParentOPR.Class).AddRange(ParentOPRSelfConnectionPointGroups)
            End If
        Else
            Dim CurrentWorkObject As VeltaNoWorkObject = Nothing

            Dim ParentWorkBlock As VeltaNoWorkBlock = Me.ParentWorkBlock
            If ParentWorkBlock Is Nothing Then Return ReturnedList

            CurrentWorkObject = ParentWorkBlock.RepresentedWorkObject

            If CurrentWorkObject Is Nothing Then Return ReturnedList

            Dim CurrentCrossReferenceWorkBlocks As VeltaNoDictionary = CurrentWorkObject.CrossReferenceWorkBlocks
            For Each CurrentCrossReferenceWorkBlock As VeltaNoWorkBlock In CurrentCrossReferenceWorkBlocks.List
                If CurrentCrossReferenceWorkBlock IsNot ParentWorkBlock Then 'If the cross reference WorkBlock is the same one as the parent WorkBlock, we are not interested in its control points (mutiple include cases).
                    ' A block without connection point groups is itself the target, filed under
                    ' its own class; a bucket for that class is added the first time it appears.
                    If CurrentCrossReferenceWorkBlock.ConnectionPointGroups.Count = 0 Then
                        If Not ConnectionPointGroupsByClass.ContainsKey(CurrentCrossReferenceWorkBlock.Class) Then
                            ConnectionPointGroupsByClass.Add(CurrentCrossReferenceWorkBlock.Class, New List(Of VeltaNoBaseObject))
                        End If
                        ConnectionPointGroupsByClass(CurrentCrossReferenceWorkBlock.Class).Add(CurrentCrossReferenceWorkBlock)
                    Else
                        ' Without ShowRedundantCrossReferences only the first group of each block
                        ' is examined. With no Type that group is filed; with a Type it is filed
                        ' only if its class name matches. For groups A then B where only B matches
                        ' the Type, nothing is added, unless redundant display is on, in which
                        ' case B is added.
                        For Each CurrentControlPoint As VeltaNoWorkObject In CurrentCrossReferenceWorkBlock.ConnectionPointGroups.List
                            If Type Is Nothing Then 'If no Type is defined for this CrossReference, any control point is acceptable.   
                                ' With no Type, a group whose class has no bucket adds nothing,
                                ' and the Exit For below still ends this block.
                                If ConnectionPointGroupsByClass.ContainsKey(CurrentControlPoint.Class) Then
                                    If Session.ShowRedundantCrossReferences Then
                                        ' All of the block's groups go into the first group's
                                        ' class bucket, whatever their own classes are.
                                        ConnectionPointGroupsByClass(CurrentControlPoint.Class).AddRange(CurrentCrossReferenceWorkBlock.ConnectionPointGroups.List)
                                    Else
                                        If CurrentCrossReferenceWorkBlock.ConnectionPointGroups.Count > 0 Then
                                            ConnectionPointGroupsByClass(CurrentControlPoint.Class).Add(CurrentCrossReferenceWorkBlock.ConnectionPointGroups.List(0))
                                        End If
                                    End If
                                End If
                                Exit For 'we can leave
                            End If

                            ' Classes are compared by Name, not by reference.
                            If CurrentControlPoint.Class.Name = Type.Name Then
                                If Not ConnectionPointGroupsByClass.ContainsKey(CurrentControlPoint.Class) Then
                                    ConnectionPointGroupsByClass.Add(CurrentControlPoint.Class, New List(Of VeltaNoBaseObject))
                                End If
                                ConnectionPointGroupsByClass(CurrentControlPoint.Class).Add(CurrentControlPoint)
                            End If

                            If Not Session.ShowRedundantCrossReferences Then
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' Flattening keeps each bucket's order, so targets come out grouped by class bucket.
        For Each AKeyValuePair In ConnectionPointGroupsByClass
            Dim CurrentControlPointList As List(Of VeltaNoBaseObject) = AKeyValuePair.Value

            For Each CurrentControlPoint As VeltaNoBaseObject In CurrentControlPointList
                ReturnedList.Add(CurrentControlPoint)
            Next
        Next

        Return ReturnedList
    End Function

    ''' <summary>
    ''' Draws nothing while hidden or in creation, or when not printable during a print draw.
    ''' Otherwise it either draws the placeholder once or draws one base-class text line per
    ''' distinct target label.
    ''' </summary>
    Public Overrides Sub Draw(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        If Not Displayed Then Return 'If this VeltaNoTextObject is not visible 

        'As this VeltaNoCrossReference is in creation, nothing to draw, except the CP associated to the parent object. 
        If InCreation Then Return

        If Not Printable Then
            If VeltaNoGlobalStuff.DrawForPrint Then Return
        End If

        ' And and Or do not short-circuit, so the target list is always computed here. The
        ' placeholder is drawn when there is neither a parent work block nor a VeltaNoOPR, or when
        ' there are no targets and ShowEmptyAttributeNames is set. With no targets and the flag
        ' off, the loop below runs zero times and nothing is drawn.
        If (ParentWorkBlock Is Nothing And ParentOPR Is Nothing) Or (CrossRefConnectionPointGroups.Count = 0 And ShowEmptyAttributeNames = True) Then   'This crossreference is not referenced on any VeltaNoWorkBlock.
            Value = "[" & [Class].Name & "]"
            MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Else
            Try
                Dim AngleInDegrees As Integer = GetContextAngle(Context)
                Dim AngleInRadians As Double = AngleInDegrees * (Math.PI / 180)
                Dim IndexForOffset As Integer = 0

                ' Clearing the stacked area and the cached line height makes both follow this
                ' draw's labels rather than the previous draw's.
                ProcessedDisplayedArea = Nothing
                _CashedCrossrefPositionOffSet = -1
                Dim AlreadyDisplayedHook As New HashSet(Of String)
                ' Each entry is cast to VeltaNoWorkObject. A failed cast, like any other exception
                ' in the loop, is caught below and stops further lines, after which the
                ' placeholder is restored.
                For Each ControlPointGroup As VeltaNoWorkObject In CrossRefConnectionPointGroups
                    Dim CrooWorkObject As VeltaNoWorkObject = ControlPointGroup
                    If CrooWorkObject Is Nothing Then Continue For
                    Dim CurrentWorkBlock As VeltaNoWorkBlock = TryCast(CrooWorkObject.Parent, VeltaNoWorkBlock)
                    Dim CurrentOPR As VeltaNoOPR = TryCast(CrooWorkObject, VeltaNoOPR)
                    Dim CurrentSheet As VeltaNoWorkBlock = TryCast(CrooWorkObject, VeltaNoWorkBlock)
                    Dim TextToDisplay As String = vbNullString

                    ' The first true case wins. An object inside a work block gets that block's
                    ' SheetPosition; in Text mode it is prefixed by its class's "Text prefix"
                    ' setting and two spaces, so prefix P and position 12 give "P  12". Otherwise
                    ' a VeltaNoOPR target or a work block target gives its own SheetPosition.
                    ' Anything else leaves Nothing and is skipped.
                    Select Case True
                        Case CurrentWorkBlock IsNot Nothing
                            Dim DisplayedText As String = ""
                            If Session.CrossReferenceDisplayMode = VeltaNoSession.CrossReferenceDisplayModes.Text Then
                                Dim TextPrefixSetting As VeltaNoSetting = CrooWorkObject.Class.GetSettingByName("Text prefix")
                                If TextPrefixSetting IsNot Nothing Then
                                    DisplayedText = TextPrefixSetting.Value
                                End If
                            End If

                            If DisplayedText <> "" Then
                                TextToDisplay = DisplayedText & "  " & CurrentWorkBlock.SheetPosition
                            Else
                                TextToDisplay = CurrentWorkBlock.SheetPosition
                            End If
                        Case CurrentOPR IsNot Nothing
                            If CurrentOPR IsNot Nothing Then TextToDisplay = CurrentOPR.SheetPosition
                        Case CurrentSheet IsNot Nothing
                            If CurrentSheet IsNot Nothing Then TextToDisplay = CurrentSheet.SheetPosition
                    End Select
                    If TextToDisplay Is Nothing Then Continue For
                    ' Targets yielding the same label are drawn once, and only drawn lines advance
                    ' the stacking index.
                    If AlreadyDisplayedHook.Contains(TextToDisplay) Then Continue For
                    AlreadyDisplayedHook.Add(TextToDisplay)
                    ' Value is set so the base Draw renders this label. ResetCashedValues(False)
                    ' drops the cached values from the previous label; it does not reset the
                    ' libraries' cross-reference block caches, which only a True argument does.
                    Value = TextToDisplay
                    ResetCashedValues(False)

                    ' Line n (IndexForOffset 0, -1, -2, ...) is shifted n line heights along the
                    ' text's rotated vertical axis. At angle 0, height 12 and zoom 1, the second
                    ' line gets (0, -12) and the third (0, -24); at 90 degrees the second gets
                    ' (12, 0). The caller's DrawingAreaOffSet is then added.
                    Dim OffSetX As Integer = Math.Sin(AngleInRadians) * (0 - IndexForOffset) * CrossrefPositionOffSet * ZoomRatio
                    Dim OffSetY As Integer = Math.Cos(AngleInRadians) * IndexForOffset * CrossrefPositionOffSet * ZoomRatio
                    Dim OffSetedPosition As New Point(OffSetX, OffSetY)
                    OffSetedPosition.Offset(DrawingAreaOffSet)

                    MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, OffSetedPosition, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

                    ' In Icon mode, the library's cross-reference block for the target's class ID
                    ' is drawn at the same offset, in a copy of the context extended by that
                    ' block, with source scale 1.
                    If Session.CrossReferenceDisplayMode = VeltaNoSession.CrossReferenceDisplayModes.Icon Then
                        Dim CurrentCrossreferenceBlock As VeltaNoCrossReferenceBlock = TryCast(CurrentLibrary.CrossReferenceBlocksPerClass(ControlPointGroup.Class.ID), VeltaNoCrossReferenceBlock)
                        If CurrentCrossreferenceBlock IsNot Nothing Then
                            Dim TempContext As New VeltaNoDictionary(Context)
                            TempContext.Add(CurrentCrossreferenceBlock, "")
                            CurrentCrossreferenceBlock.Draw(TempContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, OffSetedPosition, ConsiderScale, , , 1, , MarginOffSet)
                        End If
                    End If

                    ' After the decrement, IndexForOffset times the line height equals minus the
                    ' total height drawn so far; ResetProcessDisplayedArea turns this into the
                    ' stacked outline.
                    IndexForOffset -= 1
                    ResetProcessDisplayedArea(IndexForOffset * CrossrefPositionOffSet)
                Next

            Catch ex As Exception

            End Try

            ' Reached after the loop and after any caught exception, so in this branch the stored
            ' Value ends as the placeholder rather than the last label.
            Value = "[" & [Class].Name & "]"

        End If
    End Sub

    ''' <summary>
    ''' Returns False without touching the library cache when the base reset returns False.
    ''' Otherwise it also clears the session's current-library cross-reference block cache.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False

        Session.ResetCurrentLibraryCrossReferenceBlocksCash()

        Return True
    End Function

#End Region
#Region " Selection "

    ''' <summary>
    ''' Highlights the stacked outline through DrawMouseOver, then draws the Position object as
    ''' selected, in a copy of the context extended by it.
    ''' </summary>
    Public Overrides Sub DrawSelected(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As Color, ForActiveView As Boolean, Optional DrawingAreaOffSet As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        DrawMouseOver(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ConsiderScale, DrawingAreaOffSet, Nothing, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        'We want the text to be displayed as well.
        Dim TempContext As New VeltaNoDictionary(Context)
        TempContext.Add(Position, "")
        Position.DrawSelected(TempContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
    End Sub

    ''' <summary>
    ''' Fills the outline recorded by the previous draw with the highlight brush, then calls Draw
    ''' with ShowEmptyAttributeNames True, so the placeholder appears when there are no targets.
    ''' Draw runs after the fill and recomputes the outline for the next call.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As Color, Optional ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim CurrentBlock As VeltaNoGraphicalElement = DirectCast(Context.List(0), VeltaNoGraphicalElement)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim CurrentPath As Drawing2D.GraphicsPath = GetProcessedContourPath()
        Dim CurrentContextAngle As Integer = GetContextAngle(Context)
        Dim CurrentPosition As Point = GetContextPosition(Context)
        Dim ScaleX As Single
        GetScaleFactors(Context, ZoomRatio, ScaleX, ConsiderScale)

        'Compute the scaled DrawingAreaOffSet
        Dim OffSetX As Integer = (DrawingAreaOffSet.X / ZoomRatio)
        Dim OffSetY As Integer = (DrawingAreaOffSet.Y / ZoomRatio)
        'Similar to VeltaNoTextObject.Draw near the end
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim Offset As New Point(OffSetX, OffSetY)

        Dim NewPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(CurrentPath, ScaleX, ZoomRatio, CurrentContextAngle, CurrentPosition, Offset)
        NewPath = GetPathOffSetted(NewPath, ZoomRatio * CurrentBlock.Scale, MarginOffSet)
        If BrushForHighlight Is Nothing Then BrushForHighlight = HighlightedBrush 'Only assign the HighlightBrush if no Brush passed.
        GraphicalDisplayGraphics.FillPath(BrushForHighlight, NewPath)

        '------------------------------------------------------------
        'Permits to highlight the text when the user button is down.
        '------------------------------------------------------------
        Draw(Context, GraphicalDisplayGraphics, ZoomRatio, False, Nothing, DrawingAreaOffSet, ConsiderScale, False, True, SourceScale, SourcePosition, MarginOffSet)

        NewPath.Dispose()
    End Sub

    ''' <summary>
    ''' Once the base reset succeeds, clears this object's cached parent casts, its Type and its
    ''' target list. The per-library cross-reference block caches are reset only when
    ''' ResetChildrenCash is True and an Environment exists. The ConnectionPointGroupsByClass
    ''' buckets are kept.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        _CashedParentWorkBlock = Nothing
        _CashedParentOPR = Nothing
        If Session.Environment IsNot Nothing AndAlso ResetChildrenCash = True Then Session.Environment.ResetCrossReferenceBlockCashesForAllLibraries()
        _TypeCashed = False
        _CashedCrossRefConnectionPointGroups = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Builds a plain rectangle path of ProcessedDisplayedArea; callers scale and translate the
    ''' returned path.
    ''' </summary>
    Private Function GetProcessedContourPath() As Drawing2D.GraphicsPath
        Dim ReturnedPath As New Drawing2D.GraphicsPath

        ReturnedPath.AddRectangle(ProcessedDisplayedArea)

        Return ReturnedPath
    End Function

    ''' <summary>
    ''' HeightOffSet is minus the height stacked so far. With a line height of 12, one line gives
    ''' -12, so Y = DisplayedArea.Y and height 12. Two lines give -24, so Y = DisplayedArea.Y - 12
    ''' and height 24. The outline thus grows upward one line at a time.
    ''' </summary>
    Private Sub ResetProcessDisplayedArea(ByVal HeightOffSet As Integer)
        _ProcessedDisplayedArea.Y = DisplayedArea.Y + HeightOffSet + CrossrefPositionOffSet
        ' Within one draw, X starts at the first line's X, then only moves left and Width only grows.
        If _ProcessedDisplayedArea.Width = 0 OrElse DisplayedArea.X < _ProcessedDisplayedArea.X Then
            _ProcessedDisplayedArea.X = DisplayedArea.X
        End If
        If _ProcessedDisplayedArea.Width < DisplayedArea.Width Then
            _ProcessedDisplayedArea.Width = DisplayedArea.Width
        End If
        _ProcessedDisplayedArea.Height = Math.Abs(HeightOffSet)
    End Sub

    ''' <summary>
    ''' Navigation is handed to the parent graphical block; without one, nothing happens.
    ''' </summary>
    Public Overrides Sub Navigate(Optional SourceBlock As VeltaNoGraphicalElement = Nothing)
        If ParentGraphicalBlock Is Nothing Then Exit Sub

        ParentGraphicalBlock.Navigate(SourceBlock)
    End Sub

#End Region
#Region " DXF "

    ''' <summary>
    ''' Exports one text object per target label, plus the class's cross-reference block in Icon
    ''' mode. It appends to the given list, or to a new one when that is Nothing, and returns it.
    ''' Non-printable objects, objects with neither a parent work block nor a VeltaNoOPR, and
    ''' objects with no targets add nothing. An exception ends the loop and returns what was added
    ''' so far.
    ''' </summary>
    Public Overrides Function GetExportedObjects(GraphicalContext As ElviNo.VeltaNoDictionary, Optional AlreadyExportedObjects As System.Collections.Generic.List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        If Not Printable Then Return AlreadyExportedObjects

        'This crossreference is not referenced on any VeltaNoWorkBlock.
        If (ParentWorkBlock Is Nothing And ParentOPR Is Nothing) Or CrossRefConnectionPointGroups.Count = 0 Then Return AlreadyExportedObjects

        Try
            Dim ContextPosition As Point = GetContextPosition(GraphicalContext)
            Dim AngleInDegrees As Integer = GetContextAngle(GraphicalContext)
            Dim AngleInRadians As Double = AngleInDegrees * (Math.PI / 180)
            Dim IndexForOffset As Integer = 0

            ProcessedDisplayedArea = Nothing
            _CashedCrossrefPositionOffSet = -1

            For Each ControlPointGroup As VeltaNoWorkObject In CrossRefConnectionPointGroups
                Dim CrooWorkObject As VeltaNoWorkObject = ControlPointGroup
                If CrooWorkObject Is Nothing Then Continue For
                Dim CurrentWorkBlock As VeltaNoWorkBlock = TryCast(CrooWorkObject.Parent, VeltaNoWorkBlock)
                Dim CurrentOPR As VeltaNoOPR = TryCast(CrooWorkObject, VeltaNoOPR)
                Dim CurrentSheet As VeltaNoWorkBlock = TryCast(CrooWorkObject, VeltaNoWorkBlock)
                Dim TextToDisplay As String = vbNullString

                Select Case True
                    Case CurrentWorkBlock IsNot Nothing
                        Dim DisplayedText As String = ""
                        If Session.CrossReferenceDisplayMode = VeltaNoSession.CrossReferenceDisplayModes.Text Then
                            Dim TextPrefixSetting As VeltaNoSetting = CrooWorkObject.Class.GetSettingByName("Text prefix")
                            If TextPrefixSetting IsNot Nothing Then
                                DisplayedText = TextPrefixSetting.Value
                            End If
                        End If

                        If DisplayedText <> "" Then
                            TextToDisplay = DisplayedText & "  " & CurrentWorkBlock.SheetPosition
                        Else
                            TextToDisplay = CurrentWorkBlock.SheetPosition
                        End If
                    Case CurrentOPR IsNot Nothing
                        If CurrentOPR IsNot Nothing Then TextToDisplay = CurrentOPR.SheetPosition
                    Case CurrentSheet IsNot Nothing
                        If CurrentSheet IsNot Nothing Then TextToDisplay = CurrentSheet.SheetPosition
                End Select
                If TextToDisplay Is Nothing Then Continue For
                Value = TextToDisplay
                ResetCashedValues(False)

                ' Offsets are in unzoomed units, relative to the context position. At angle 0 and
                ' line height 12, the second label goes to the context position plus (0, -12).
                ' Every label with text gets a line here, including repeated ones.
                Dim OffSetX As Integer = Math.Sin(AngleInRadians) * IndexForOffset * CrossrefPositionOffSet
                Dim OffSetY As Integer = Math.Cos(AngleInRadians) * IndexForOffset * CrossrefPositionOffSet
                Dim OffSetedPosition As New Point(OffSetX, OffSetY)
                Dim ConnectionPointPosition As Point = ContextPosition
                ConnectionPointPosition.Offset(OffSetedPosition)
                Dim CurrentList As New List(Of Point)
                CurrentList.Add(ConnectionPointPosition)

                ' The exported text carries this object's font name, style flags, angle, alignment
                ' and color, with FontSize times 10 as its size.
                AlreadyExportedObjects.Add(New VeltaNoExportedTextObject(CurrentList, TextToDisplay, Font.Name, FontSize * 10, Angle, Alignment, Color, Bold, Italic, Underlined, Strikeout))

                If Session.CrossReferenceDisplayMode = VeltaNoSession.CrossReferenceDisplayModes.Icon Then
                    ' In Icon mode, the icon block exports itself into the same list at the
                    ' label's position, with a fresh context holding only that block.
                    Dim CurrentCrossreferenceBlock As VeltaNoCrossReferenceBlock = TryCast(CurrentLibrary.CrossReferenceBlocksPerClass(ControlPointGroup.Class.ID), VeltaNoCrossReferenceBlock)
                    If CurrentCrossreferenceBlock IsNot Nothing Then
                        Dim TempContext As New VeltaNoDictionary
                        TempContext.Add(CurrentCrossreferenceBlock, "")
                        AlreadyExportedObjects = CurrentCrossreferenceBlock.GetExportedObjects(TempContext, AlreadyExportedObjects, ConnectionPointPosition)
                    End If
                End If

                IndexForOffset -= 1
            Next
        Catch ex As Exception

        End Try

        Return AlreadyExportedObjects
    End Function

#End Region
#Region " Upgrade "

    ''' <summary>
    ''' Runs the base upgrade first, then this class's own step.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()

        V_1_2_67_Upgrade()
    End Sub

    ''' <summary>
    ''' Applies only when a root object exists and reports that the "1.2.67" step is due. If the
    ''' Type is named "Connection point group", the class's "Type" value holder is cleared. If no
    ''' Type resolves, reading its Name throws and the empty Catch leaves the setting as it was.
    ''' </summary>
    Private Sub V_1_2_67_Upgrade()
        If RootObject Is Nothing OrElse Not RootObject.ShouldUpgrade("1.2.67") Then Exit Sub

        Try
            If Type.Name = "Connection point group" Then
                Dim CrooSetting As VeltaNoInterfaces.IVeltaNoValueHolder = [Class]("Type")
                If CrooSetting IsNot Nothing Then
                    CrooSetting.SetValue(Me, "")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region
#Region " Ribbon Related "

    ''' <summary>
    ''' Keeps the base template and, when the template has one, makes double-click call the ribbon
    ''' item whose function call is cstNavigate.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim TempRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall(cstNavigate)
        If TempRibbonItem IsNot Nothing Then UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = TempRibbonItem

        Return UIMenuAndRibbonTemplate
    End Function

#End Region
End Class
