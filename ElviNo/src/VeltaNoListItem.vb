''' <summary>
''' Represents one item of a list as a graphical block that cannot be scaled and draws or exports
''' its child objects on behalf of one source object at a time. Draw and GetExportedObjects first
''' store that source object, which the LISTEDOBJECT query then returns. The item caches two things:
''' the listed object class, resolved from a property and dropped by ResetCashedValues or by
''' UpdateCashedProperty; and a text graphics path cache bound to this item, created by both
''' constructors. Linking only works with a VeltaNoListHeader, which receives the item as a
''' sub-object, while highlighting, positioned paths and format painting do nothing here.
''' </summary>
Public Class VeltaNoListItem
    Inherits VeltaNoGraphicalBlock


    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
        _CashedtextGraphicsPathsPerListedObject = New VeltaNoListItemTextGraphicsPathsCash(Me)
    End Sub

    ''' <summary>
    ''' The base always receives True in the seventh position, whatever FromDerivedClass holds. The
    ''' child-added event is raised here instead, after the path cache exists, and is skipped when
    ''' FromDerivedClass is True.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "List item", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)
        _CashedtextGraphicsPathsPerListedObject = New VeltaNoListItemTextGraphicsPathsCash(Me)
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Set only by Draw and GetExportedObjects, so it holds the last object rendered or exported.
    ''' It stays Nothing until one of them runs.
    ''' </summary>
    Private _SourceObject As VeltaNoObject
    Public ReadOnly Property SourceObject() As VeltaNoObject
        Get
            Return _SourceObject
        End Get
    End Property


    ''' <summary>
    ''' Keeps the size of DisplayedArea and shifts only its location. For example, an area at
    ''' (10,20) of 50x30 with offset (5,-3) gives an area at (15,17) of 50x30.
    ''' </summary>
    Public ReadOnly Property OffSettedDisplayedArea(ByVal CurrentOffSet As Point) As Rectangle
        Get
            Dim Result As Rectangle
            Result = DisplayedArea
            Dim NewLocation As Point = Result.Location
            NewLocation.Offset(CurrentOffSet)
            Result.Location = NewLocation
            Return Result

        End Get
    End Property

    Private _CashedListedObjectClass As VeltaNoClass
    Private _CashedListedObjectClassPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Resolved on the first read. The "Listed object class" property definition is fetched, its
    ''' value on this item is looked up as a hierarchical path in Session, and the result is cast to
    ''' VeltaNoClass. If the path does not give a class, the cache stays Nothing and the lookup runs
    ''' again on the next read. The definition is kept so UpdateCashedProperty can recognise it.
    ''' </summary>
    Public ReadOnly Property ListedObjectClass() As VeltaNoClass
        Get
            If _CashedListedObjectClass Is Nothing Then
                _CashedListedObjectClassPropertyDefinition = [Class]("Listed object class", True)
                _CashedListedObjectClass = TryCast(Session.GetObjectByHierarchicalPath(_CashedListedObjectClassPropertyDefinition.GetValue(Me, True)), VeltaNoClass)
            End If
            Return _CashedListedObjectClass
        End Get
    End Property

    Private _CashedtextGraphicsPathsPerListedObject As VeltaNoListItemTextGraphicsPathsCash
    Public ReadOnly Property CashedtextGraphicsPathsPerListedObject As VeltaNoListItemTextGraphicsPathsCash
        Get
            Return _CashedtextGraphicsPathsPerListedObject
        End Get
    End Property

    Public Overrides ReadOnly Property CanScale() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Both "LISTEDOBJECT" and "GETLISTEDOBJECT" give the source object list, and every other query
    ''' goes to the base class.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim Result As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "LISTEDOBJECT", "GetListedObject".ToUpper
                QueryResult.ResultList = GetListedObject()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        End Select
        Return QueryResult
    End Function
    ''' <summary>
    ''' Returns an empty list before any Draw or export has set a source object, otherwise a list
    ''' with that one object.
    ''' </summary>
    Private Function GetListedObject() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        If SourceObject IsNot Nothing Then
            Result.Add(SourceObject)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Each child is drawn for the given source object. Text children have their cached text
    ''' cleared and are drawn with the shared VeltaNoQueryResult.ByPassCashedValue flag forced on,
    ''' so they are evaluated afresh for this source object.
    ''' </summary>
    Public Overridable Overloads Sub Draw(SourceObject As VeltaNoObject, Context As VeltaNoDictionary, GraphicalDisplayGraphics As System.Drawing.Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As System.Drawing.Color, Optional DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional UnscaledOffSet As Integer = 1, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As System.Drawing.Point = Nothing, Optional MarginOffSet As Point = Nothing)
        _SourceObject = SourceObject
        For Each CurrentgraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim IsCashing As Boolean = False
            Dim CurrentTextObject As VeltaNoTextObject = TryCast(CurrentgraphicalObject, VeltaNoTextObject)
            If CurrentTextObject IsNot Nothing Then
                'Passage forcé via les variables de texte pur
                'Le cash réel de la propriété se faisant dans la phase d'analyse de la liste
                CurrentTextObject.ResetCashedtext()
                ' IsCashing records that the flag was already on, so it is not switched off
                ' afterwards. For example, if the flag is off on entry, it is set for the draw and
                ' cleared after it; if it is on on entry, it is left on.
                If VeltaNoQueryResult.ByPassCashedValue Then
                    IsCashing = True
                Else
                    VeltaNoQueryResult.ByPassCashedValue = True
                End If
            End If
            ' Each child gets its own dictionary built from Context, with the child added as a key
            ' with an empty value.
            Dim CurrentContext As New VeltaNoDictionary(Context)
            CurrentContext.Add(CurrentgraphicalObject, "")
            CurrentgraphicalObject.Draw(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, SourceScale, SourcePosition, MarginOffSet)
            If CurrentTextObject IsNot Nothing AndAlso Not IsCashing Then
                VeltaNoQueryResult.ByPassCashedValue = False
            End If
        Next

    End Sub


    ''' <summary>
    ''' Caches are reset with their children before the base export, so the geometry reflects the
    ''' new source object. Every point is then shifted by Offset, for example (3,4) with offset
    ''' (10,0) becomes (13,4). The objects are appended to AlreadyExportedObjects, and that same
    ''' list is returned, so callers can gather several items into one list.
    ''' </summary>
    Public Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, SourceObject As VeltaNoObject, Offset As Point, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        _SourceObject = SourceObject
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If
        ResetCashedValues(True)
        Dim Result As List(Of VeltaNoExportedObject) = MyBase.GetExportedObjects(GraphicalContext, Nothing)
        For Each CurrentExportedObject In Result
            For i As Integer = 0 To CurrentExportedObject.Points.Count - 1
                ' The point is offset on a local variable, so it must be stored back into Points
                ' for the shift to take effect.
                Dim CurrentPoint = CurrentExportedObject.Points(i)
                CurrentPoint.Offset(Offset)
                CurrentExportedObject.Points(i) = CurrentPoint
            Next
            AlreadyExportedObjects.Add(CurrentExportedObject)
        Next
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Moves InitialOffSet back or forward by Index times the item's height or width. For example,
    ''' Down with Index 2 and a height of 30 turns (0,0) into (0,-60), and Left with a width of 50
    ''' and Index 1 gives (50,0). Any other direction leaves the offset unchanged.
    ''' </summary>
    Private Function GetDirectionOffSet(ByVal Direction As VeltaNoGraphicalBlock.ExpandDirections, ByVal InitialOffSet As Point, ByVal Index As Integer) As Point
        Dim Result As Point = InitialOffSet
        Select Case Direction
            Case ExpandDirections.Down
                Result.Offset(New Point(0, -DisplayedArea.Height * Index))
            Case ExpandDirections.Up
                Result.Offset(New Point(0, DisplayedArea.Height * Index))
            Case ExpandDirections.Right
                Result.Offset(New Point(-DisplayedArea.Width * Index, 0))
            Case ExpandDirections.Left
                Result.Offset(New Point(DisplayedArea.Width * Index, 0))
        End Select
        Return Result

    End Function

    Public Overrides Sub LinkWithGraphicalBlock(GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
        Dim FinalHeader As VeltaNoListHeader
        FinalHeader = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoListHeader)
        ' Only a list header can take the item; any other block is ignored.
        If FinalHeader Is Nothing Then Exit Sub
        Dim AddedGraphicalObject As VeltaNoGraphicalObject = FinalHeader.AddSubObject(Me, TopLevelParentGraphicalElement)
        ' Clears the stored position of the object the header returned.
        AddedGraphicalObject.StoredPosition = Nothing

    End Sub
    Public Overrides Sub JustGotPasted(PastedObjects As List(Of VeltaNoObject), Optional Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
        Dim FinalWork As VeltaNoWorkObject
        ' Position and caches are only reset when the pasted item's parent is a work object.
        FinalWork = TryCast(Parent(False), VeltaNoWorkObject)
        If FinalWork IsNot Nothing Then
            StoredPosition = Nothing
            ResetCashedValues(True)
        End If

    End Sub

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports False, the item's own caches are left untouched and False is
        ' passed on.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedListedObjectClassPropertyDefinition = Nothing
        _CashedListedObjectClass = Nothing
        ' The path cache is reset in place rather than replaced, so it stays bound to this item.
        If _CashedtextGraphicsPathsPerListedObject IsNot Nothing Then _CashedtextGraphicsPathsPerListedObject.ResetCashedValues()
        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' The stored property definition and the cached class are dropped here.
        If ReferencePropertyDefinition Is _CashedListedObjectClassPropertyDefinition Then
            _CashedListedObjectClassPropertyDefinition = Nothing
            _CashedListedObjectClass = Nothing
        End If
    End Sub

    Public Overrides Sub SetPositionedGraphicsPath(Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        'Do nothing. Actual work done in the linked header
    End Sub

    Public Overrides Overloads Sub DrawHighlighted(Context As VeltaNoDictionary, GraphicalDisplayGraphics As System.Drawing.Graphics, ZoomRatio As Single, BackColor As System.Drawing.Color, Optional ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As System.Drawing.Point = Nothing, Optional MarginOffSet As Point = Nothing)
        'Highlighting done in the header
    End Sub

    ''' <summary>
    ''' The base is not called, so format painting never changes this item.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
        'Do nothing
    End Sub

    ''' <summary>
    ''' An item may go onto a work object whose class is a subclass of "Work field classes";
    ''' otherwise the base decides. Any exception during the check gives Disallow.
    ''' </summary>
    Public Overrides Function CanPasteOn(ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Try
            Dim FinalWorkField As VeltaNoWorkObject
            FinalWorkField = TryCast(ObjectToPasteOn, VeltaNoWorkObject)
            If FinalWorkField IsNot Nothing Then
                If FinalWorkField.Class.IsSubClassOf("Work field classes", True) Then Return AllowAsChildStatuses.Allow
            End If
            Return MyBase.CanPasteOn(ObjectToPasteOn)
        Catch ex As Exception
            Return AllowAsChildStatuses.Disallow
        End Try
    End Function

End Class
