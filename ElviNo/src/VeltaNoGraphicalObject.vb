' Provides the abstract base for drawable objects in the VeltaNo tree. Positions come from the
' first construction point, combined with each graphical parent's position, scale and angle.
' Type-filtered child lists are built lazily, patched by AddObjectToChildrenCashes and
' RemoveObjectFromChildrenCashes, and discarded by the reset methods. On a sheet or grouping,
' UpdateConnections lists connections and connection points, indexes them by position, deletes,
' merges and splits overlapping connections, then recomputes OPR and oriented-connection
' candidates; AfterUserFunctionUpdates runs it before the association and cable-indicator updates.
' The Closed flag follows the base data in snapshots and streams, so write and read order must
' match.
Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports WW.Cad.Drawing
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports System.Xml.XPath
Imports System.Windows.Forms


''' <summary>
''' Instances exist only through derived types. Most state here is caches: each lazily filled field
''' that depends on children or on stored property values is cleared in ResetCashedValues or
''' ResetGraphicalCashes, and a new cache field needs the same treatment or it will outlive edits to
''' the object.
''' </summary>
Public MustInherit Class VeltaNoGraphicalObject
    Inherits VeltaNoGraphicalElement

#Region "Strings"

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Forwards only the blank-creation flag to the base and, unlike the other constructor, raises
    ''' no ObjectChildAdded event on any parent.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <param name="Parent">Parent object.</param>
    ''' <param name="GraphicalClassName">Name of the class corresponding to the object determining the nature of the object graphical properties.</param>
    Public Sub New(ByVal Parent As VeltaNoObject, _
    Optional GraphicalClassName As String = "", _
    Optional IsSystem As Boolean = False, _
    Optional [ReadOnly] As Boolean = False, _
    Optional ByVal FromDerivedClass As Boolean = False, _
    Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        ' Hands the parent, graphical class name, system and read-only flags and the graphical
        ' context to the base constructor before any derived constructor body runs.
        MyBase.New(Parent, GraphicalClassName, IsSystem, [ReadOnly], True, GraphicalContext)

        ' The parent is told about the new child only when FromDerivedClass is False, so a derived
        ' constructor that passes True gets no notification from here and must raise one itself if
        ' it wants it.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub

#End Region


#Region "Properties"

#Region "Angle"

    ''' <summary> Get the implied angle of rotations for an object. </summary>  
    ''' <date> 13 NOV 2010 </date>
    ''' <remarks></remarks>
    Private _AllowRotateCashed As Boolean = False
    ''' <summary>
    ''' Reads the class's overloaded 'Allow rotate' setting and maps it to a Boolean; only a value
    ''' equal to cstVeltaNoTRUE gives True, so an empty or unknown setting means rotation is not
    ''' allowed.
    ''' </summary>
    Public Property AllowRotate As Boolean
        Get
            ' The answer in _CashedAllowRotate is read again from the class setting whenever
            ' _AllowRotateCashed is False, which the setter forces after every write.
            If _AllowRotateCashed = False Then
                Dim s As String = Me.Class.GetOverloadedSettingByName("Allow rotate")(True)
                If s = cstVeltaNoTRUE Then
                    _CashedAllowRotate = True
                Else
                    _CashedAllowRotate = False
                End If
            End If


            Return _CashedAllowRotate
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    ' The setting is stored as the cstVeltaNoTRUE or cstVeltaNoFALSE string, the
                    ' same constants the getter compares against.
                    Me.Class.GetOverloadedSettingByName("Allow rotate")(True) = cstVeltaNoTRUE
                Case False
                    Me.Class.GetOverloadedSettingByName("Allow rotate")(True) = cstVeltaNoFALSE
            End Select
            ' Clearing the flag makes the next read go back to the class setting instead of the
            ' previously stored value.
            _AllowRotateCashed = False
        End Set
    End Property

#End Region

#Region "ConstructionPoints"

    ''' <summary>
    ''' Builds, once, the list of direct children that are construction points, in the order they
    ''' appear in Children; the first of them becomes Position. The list is patched by the add and
    ''' remove cache methods and rebuilt after ResetCashedValues.
    ''' </summary>
    Public Overridable ReadOnly Property ConstructionPoints As VeltaNoDictionary
        Get
            If _CashedConstructionPoints IsNot Nothing Then Return _CashedConstructionPoints

            ' For a valid object that is either not file-backed or already fully loaded, having no
            ' children at all triggers ResetCashedValues(True) first, clearing this object's and
            ' its children's caches before the empty list is cached.
            If Me.IsValid Then
                If Me.FilePath = "" OrElse Me.LoadResolved Then
                    If Me.Children.Count = 0 Then Me.ResetCashedValues(True)
                End If
            End If

            ' The result is cached even when empty; an object with no construction points keeps an
            ' empty dictionary until one is added through AddObjectToChildrenCashes or the caches
            ' are reset.
            _CashedConstructionPoints = New VeltaNoDictionary
            For Each ChildObject In Me.Children.List
                If _CashedConstructionPoints Is Nothing Then _CashedConstructionPoints = New VeltaNoDictionary
                Dim ConstructionPoint As VeltaNoConstructionPoint = TryCast(ChildObject, VeltaNoConstructionPoint)
                If ConstructionPoint IsNot Nothing Then
                    _CashedConstructionPoints.Add(ConstructionPoint)
                End If
            Next

            Return _CashedConstructionPoints
        End Get
    End Property

    ''' <summary>
    ''' Holds the first construction point, used as the object's anchor by StoredPosition, Move,
    ''' SetPosition and the sort helpers. A lookup that fails or finds no construction point leaves
    ''' Nothing, which is not cached, so the next read searches again.
    ''' </summary>
    Private _CashedPosition As VeltaNoConstructionPoint = Nothing
    ''' <summary> Returns the block construction point.</summary>  
    ''' <date>21/08/2006 19:52:54</date>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Position As VeltaNoConstructionPoint
        Get
            If _CashedPosition Is Nothing Then
                Try
                    ' Any exception from building ConstructionPoints is swallowed here and simply
                    ' yields no position; callers must handle Nothing.
                    If Me.ConstructionPoints.Count > 0 Then
                        _CashedPosition = Me.ConstructionPoints.List(0)
                    End If
                Catch ex As Exception
                    _CashedPosition = Nothing
                End Try
            End If

            Return _CashedPosition
        End Get
    End Property

    ''' <summary>
    ''' Defaults to the anchor point; overrides may return a different corner, and
    ''' SortGraphicalObjectsBasedOnGlobalGraphicalPosition sorts by this value rather than by
    ''' Position.
    ''' </summary>
    Public Overridable ReadOnly Property TopLeftPosition As VeltaNoConstructionPoint
        Get
            Return Position
        End Get
    End Property


    Private _Closed As Boolean = False
    ''' <summary>
    ''' Plain flag with no side effects on assignment; it is carried across copies and persistence
    ''' by MakeObjectSnapShot, ReadObjectSnapShot, ReadBasicValuesFromObject, SaveToFile and
    ''' LoadFromStream.
    ''' </summary>
    Public Overridable Property Closed As Boolean
        Get
            Return _Closed
        End Get
        Set(value As Boolean)

            _Closed = value

        End Set
    End Property

    ''' <summary>
    ''' Zero in this class; KeepProportionalityWhileMovingConstructionPoints treats zero as no ratio
    ''' to keep and returns False without looking at anything else.
    ''' </summary>
    Public Overridable ReadOnly Property Proportionality As Single
        Get
            Return 0
        End Get
    End Property

    Private _ForcedProportionality As Boolean = False
    Public ReadOnly Property KeepProportionalityWhileMovingConstructionPoints As Boolean
        Get
            ' A non-zero Proportionality alone is not enough: the answer then comes from
            ' _ForcedProportionality, which starts as False.
            If Me.Proportionality = 0 Then
                Return False
            Else
                Select Case _ForcedProportionality
                    Case True
                        Return True
                    Case False
                        Return False
                End Select
            End If
        End Get
    End Property

#End Region

#Region "Parent(s)"

    ''' <summary>
    ''' Each of these parent accessors is a plain cast of the direct Parent and returns Nothing for
    ''' any other parent type; none of them walks further up the tree.
    ''' </summary>
    Public ReadOnly Property ParentGraphicalGrouping As VeltaNoGraphicalGrouping
        Get
            Return TryCast(Me.Parent, VeltaNoGraphicalGrouping)
        End Get
    End Property

    Public ReadOnly Property ParentGraphicalBlock As VeltaNoGraphicalBlock
        Get
            Return TryCast(Me.Parent, VeltaNoGraphicalBlock)
        End Get
    End Property

    Public ReadOnly Property ParentLayoutBlock As VeltaNoLayoutBlock
        Get
            Return TryCast(Me.Parent, VeltaNoLayoutBlock)
        End Get
    End Property


    ''' <summary>
    ''' False in this class; overrides decide whether selection drawing also shows construction
    ''' points.
    ''' </summary>
    Public Overridable ReadOnly Property DrawConstructionPointsOnSelection As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Position"

    Private _PositionWhenSaved As Point
    Public Property PositionWhenSaved As Point
        Get
            Return _PositionWhenSaved
        End Get
        Set(value As Point)
            _PositionWhenSaved = value
        End Set
    End Property

    ''' <summary>
    ''' Caches the anchor coordinates read from the Position construction point. Point.IsEmpty is
    ''' the not-yet-read marker, so an object anchored exactly at (0,0) re-reads the property values
    ''' on every access.
    ''' </summary>
    Protected _CashedStoredPosition As Point = Nothing
    Public Overrides Property StoredPosition As Point
        Get
            If _CashedStoredPosition.IsEmpty Then
                Try
                    ' X and Y are read through the position point's class property definitions and
                    ' converted with CInt; stored values '120' and '-40' give Point(120, -40). A
                    ' missing Position or an unconvertible value throws and leaves the empty
                    ' point.
                    _CashedStoredPosition = New Point(CInt(Me.Position.Class.ItemByName("X", True).GetValue(Me.Position, True)), CInt(Me.Position.Class.ItemByName("Y", True).GetValue(Me.Position, True)))
                Catch ex As Exception
                    _CashedStoredPosition = Nothing
                End Try
            End If

            Return _CashedStoredPosition
        End Get
        Set(value As Point)

            ' Without an anchor point there is nowhere to store the value, so the assignment is
            ' silently ignored.
            If Me.Position Is Nothing Then Exit Property

            ' Coordinates are stored as strings in the construction point's X and Y properties,
            ' the same properties the getter parses.
            Me.Position.Class.ItemByName("X", True).SetValue(Me.Position, value.X.ToString)
            Me.Position.Class.ItemByName("Y", True).SetValue(Me.Position, value.Y.ToString)
            ' Resetting to the empty point forces the next read to parse the freshly written
            ' property values.
            _CashedStoredPosition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Displayed positions already computed for this object, one per root element; cleared by both
    ''' reset methods and by UpdateObjectInChildrenCashes when the base replaces an object.
    ''' </summary>
    Private _CashedDisplayedPositions As New Dictionary(Of VeltaNoGraphicalElement, Point)
    ''' <summary>
    ''' Computes where the anchor lands in the root element's coordinates by recursing up
    ''' ParentGraphicalElement: the parent's displayed position plus this object's stored position
    ''' scaled by the parent's combined scales and rotated about the origin by the combined angles.
    ''' With a parent at (100,50), a stored position of (10,0), scale 2 and angle 0, the result is
    ''' (120,50).
    ''' </summary>
    Default Public Overrides ReadOnly Property DisplayedPosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0) As Point
        Get
            ' The root itself and any object without a graphical parent sit at the origin, which
            ' ends the recursion.
            If Me.ParentGraphicalElement Is Nothing Or Me Is RootGraphicalElement Then Return Nothing

            ' Only rotated results are cached, keyed by the root element alone; a NoRotation call
            ' neither reads nor fills the cache, so unrotated and rotated answers never mix.
            If _CashedDisplayedPositions.ContainsKey(RootGraphicalElement) And Not NoRotation Then Return _CashedDisplayedPositions.Item(RootGraphicalElement)

            Dim ThisParentDisplayedPosition As Point = Me.ParentGraphicalElement.DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
            Dim GlobalScale As Single = 1
            ' With ConsiderScale False the stored offset is used at its raw size.
            If ConsiderScale Then GlobalScale = Me.ParentGraphicalElement.GetCombinedScales

            Dim RootGraphicalElementContext As VeltaNoDictionary = Me.GetNaturalGraphicalContext()
            ' The angle comes from this object's natural graphical context, not from the
            ' RootGraphicalElement argument, so the root only decides where the recursion stops.
            Dim CombinedAngles As Integer = Me.GetCombinedAngles(RootGraphicalElementContext, True)

            Dim CurrentStoredPosition As Point = Me.StoredPosition
            Dim ScaledAndRotadedStoredPosition As PointF = New PointF(CurrentStoredPosition.X * GlobalScale, CurrentStoredPosition.Y * GlobalScale)

            If NoRotation Then CombinedAngles = 0

            ' Rotation is about the origin of the parent's frame; the result is then shifted by
            ' the parent's displayed position.
            Dim Result As Point = GetRotatedPointEx(New Point(0, 0), ScaledAndRotadedStoredPosition, CombinedAngles)
            Result.Offset(ThisParentDisplayedPosition)

            ' Add cannot meet a duplicate key here: reaching this line with NoRotation False means
            ' the earlier ContainsKey test failed.
            If Not NoRotation Then _CashedDisplayedPositions.Add(RootGraphicalElement, Result)
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Computes the anchor in the frame of the first element of GraphicalContext, a chain running
    ''' from that root down to this object as its last entry. The root answers (0,0); otherwise the
    ''' parent's context position is computed on the chain minus this object, and the stored
    ''' position, scaled by the parent's context scale and rotated by its context angle, is added.
    ''' For [sheet, block, this] with the block at (200,100), scale 1, angle 0 and a stored (15,5),
    ''' the result is (215,105).
    ''' </summary>
    Public Overloads Overrides ReadOnly Property GetContextPosition(ByVal GraphicalContext As VeltaNoDictionary, Optional SkipFirstAngle As Boolean = False, Optional InducedAngle As Integer = 0) As Point
        Get

            ' Cached results are keyed by the context signature and used only for plain calls;
            ' SkipFirstAngle or a non-zero InducedAngle always recomputes and never stores.
            If _CashedContextPosition.ContainsKey(GraphicalContext.Signature) AndAlso Not SkipFirstAngle AndAlso InducedAngle = 0 Then
                Return _CashedContextPosition(GraphicalContext.Signature)
            End If

            If GraphicalContext.List(0) Is Me Then
                Dim Result = New Point(0, 0)
                If Not SkipFirstAngle AndAlso InducedAngle = 0 Then
                    If Not _CashedContextPosition.ContainsKey(GraphicalContext.Signature) Then
                        _CashedContextPosition.Add(GraphicalContext.Signature, Result)
                    End If
                End If

                Return Result
            End If

            If GraphicalContext.List(GraphicalContext.Count - 1) Is Me Then
                ' The parent chain is a copy, so the caller's context still contains this object.
                Dim ParentGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                ParentGraphicalContext.Remove(Me)

                Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(ParentGraphicalContext.List(ParentGraphicalContext.Count - 1), VeltaNoGraphicalElement)
                Dim ParentPosition As Point = ParentGraphicalElement.GetContextPosition(ParentGraphicalContext)
                Dim ParentScale As Single = ParentGraphicalElement.GetContextScale(ParentGraphicalContext)

                Dim CurrentStoredPosition As Point = Me.StoredPosition
                Dim ScaledStoredPosition As PointF = New PointF(CurrentStoredPosition.X * ParentScale, CurrentStoredPosition.Y * ParentScale)

                Dim Angle As Integer = ParentGraphicalElement.GetContextAngle(ParentGraphicalContext)
                ' SkipFirstAngle drops the rotation only when the parent is the root itself, and
                ' InducedAngle is added only when the parent sits directly below the root.
                If SkipFirstAngle AndAlso ParentGraphicalContext.Count = 1 Then Angle = 0
                If ParentGraphicalContext.Count = 2 Then Angle += InducedAngle

                Dim Result As Point = GetRotatedPointEx(New Point(0, 0), ScaledStoredPosition, Angle)
                Result.Offset(ParentPosition)
                If Not SkipFirstAngle AndAlso InducedAngle = 0 Then
                    If Not _CashedContextPosition.ContainsKey(GraphicalContext.Signature) Then
                        _CashedContextPosition.Add(GraphicalContext.Signature, Result)
                    End If
                End If

                Return Result
            End If

            ' An object that is neither the first nor the last entry of the chain gets the empty
            ' point, which equals (0,0).
            Return Nothing

        End Get
    End Property

#End Region

#Region "Children"

    ''' <summary>
    ''' Direct child work blocks in child order; also the source for ChildrenHarnessAccessoryBlocks
    ''' and for the work-block part of ListAllConnectionPoints.
    ''' </summary>
    Private _CashedChildrenWorkBlocks As VeltaNoDictionary
    Public ReadOnly Property ChildrenWorkBlocks() As VeltaNoDictionary
        Get

            If _CashedChildrenWorkBlocks Is Nothing Then
                _CashedChildrenWorkBlocks = New VeltaNoDictionary
                For Each PotentialWorkBlock As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                    Dim Block As VeltaNoWorkBlock = TryCast(PotentialWorkBlock, VeltaNoWorkBlock)
                    If Block IsNot Nothing Then
                        _CashedChildrenWorkBlocks.Add(Block)
                    End If
                Next

            End If

            Return _CashedChildrenWorkBlocks

        End Get
    End Property

    ''' <summary>
    ''' Direct child connection-point blocks; the early return hands back the built list, and an
    ''' empty result is cached as well.
    ''' </summary>
    Private _CashedChildrenConnectionPointBlocks As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenConnectionPointBlocks() As VeltaNoDictionary
        Get
            If _CashedChildrenConnectionPointBlocks IsNot Nothing Then Return _CashedChildrenConnectionPointBlocks

            _CashedChildrenConnectionPointBlocks = New VeltaNoDictionary
            For Each PotentialConnectionPointBlock As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                Dim Block As VeltaNoConnectionPointBlock = TryCast(PotentialConnectionPointBlock, VeltaNoConnectionPointBlock)
                If Block IsNot Nothing Then
                    _CashedChildrenConnectionPointBlocks.Add(Block)
                End If
            Next

            Return _CashedChildrenConnectionPointBlocks

        End Get
    End Property

    ' ''' <summary> Get the children OPRs.</summary>  
    ' ''' <date>17/01/2007 22:29:43</date>
    ' ''' <remarks></remarks>
    Private _CashedChildrenOPRs As VeltaNoDictionary
    ''' <summary>
    ''' Direct child OPRs in child order; ListAllConnectionPoints collects their connection points,
    ''' and the list is patched on add and remove like the other child caches.
    ''' </summary>
    Public ReadOnly Property ChildrenOPRs() As VeltaNoDictionary
        Get
            If _CashedChildrenOPRs Is Nothing Then
                _CashedChildrenOPRs = New VeltaNoDictionary
                For Each PotentialOPR As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                    Dim OPR As VeltaNoOPR = TryCast(PotentialOPR, VeltaNoOPR)
                    If OPR IsNot Nothing Then
                        _CashedChildrenOPRs.Add(OPR)
                    End If
                Next

            End If
            Return _CashedChildrenOPRs
        End Get
    End Property

    ' ''' <summary> Get the children connections.</summary>  
    ' ''' <date>17/01/2007 22:29:43</date>
    ' ''' <remarks></remarks>
    Private _CashedChildrenConnections As VeltaNoDictionary
    ''' <summary>
    ''' Direct child connections only; connections inside child groupings are reached through
    ''' ListAllConnections, which recurses.
    ''' </summary>
    Public ReadOnly Property ChildrenConnections() As VeltaNoDictionary
        Get
            If _CashedChildrenConnections Is Nothing Then
                _CashedChildrenConnections = New VeltaNoDictionary
                For Each PotentialConnection As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                    Dim Connection As VeltaNoConnection = TryCast(PotentialConnection, VeltaNoConnection)
                    If Connection IsNot Nothing Then
                        _CashedChildrenConnections.Add(Connection)
                    End If
                Next

            End If
            Return _CashedChildrenConnections
        End Get
    End Property

    ''' <summary>
    ''' Cable indicators found directly among the children plus, recursively, those each child
    ''' grouping reports, flattened into one list that UpdateCablingindicatorOverConnections walks.
    ''' Only ResetCashedValues discards it.
    ''' </summary>
    Private _CashedSubCableIndicators As VeltaNoDictionary
    ''' <summary> Returns the subcable indicators of this object.</summary>  
    ''' <date>14 JUN 2012</date>
    ''' <remarks></remarks>
    Public ReadOnly Property SubCableIndicators() As VeltaNoDictionary
        Get
            If _CashedSubCableIndicators Is Nothing Then
                _CashedSubCableIndicators = New VeltaNoDictionary
                For Each SybObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                    Dim SubCableIndicator As VeltaNoCableIndicator = TryCast(SybObject, VeltaNoCableIndicator)
                    If SubCableIndicator IsNot Nothing Then
                        _CashedSubCableIndicators.Add(SubCableIndicator)
                    End If

                    'look into subclassed groupings
                    Dim SybGrouping As VeltaNoGraphicalGrouping = TryCast(SybObject, VeltaNoGraphicalGrouping)
                    If SybGrouping IsNot Nothing Then
                        ' A grouping's own SubCableIndicators already includes its nested
                        ' groupings, so one level of iteration here covers the whole subtree.
                        For Each Subsubcableindicator As VeltaNoCableIndicator In SybGrouping.SubCableIndicators.List
                            _CashedSubCableIndicators.Add(Subsubcableindicator)
                        Next
                    End If

                Next
            End If


            Return _CashedSubCableIndicators
        End Get
    End Property


    Private _CashedChildrenAssociationBlocks As List(Of VeltaNoAssociationBlock)
    ''' <summary>
    ''' Built once from the direct children by type, as a List rather than a VeltaNoDictionary.
    ''' </summary>
    Public ReadOnly Property ChildrenAssociationBlocks() As List(Of VeltaNoAssociationBlock)
        Get
            If _CashedChildrenAssociationBlocks Is Nothing Then
                _CashedChildrenAssociationBlocks = New List(Of VeltaNoAssociationBlock)
                For Each PotentialBlock As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                    Dim Block As VeltaNoAssociationBlock = TryCast(PotentialBlock, VeltaNoAssociationBlock)
                    If Block IsNot Nothing Then
                        _CashedChildrenAssociationBlocks.Add(Block)
                    End If
                Next

            End If
            Return _CashedChildrenAssociationBlocks
        End Get
    End Property

    Private _CashedChildrenGraphicalGrouping As VeltaNoDictionary
    ''' <summary>
    ''' Direct child groupings, the entry points for the recursion in ListAllConnections and
    ''' ListAllConnectionPoints.
    ''' </summary>
    Public ReadOnly Property ChildrenGraphicalGrouping() As VeltaNoDictionary
        Get
            If _CashedChildrenGraphicalGrouping Is Nothing Then
                _CashedChildrenGraphicalGrouping = New VeltaNoDictionary
                For Each PotentialGrouping As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                    Dim Grouping As VeltaNoGraphicalGrouping = TryCast(PotentialGrouping, VeltaNoGraphicalGrouping)
                    If Grouping IsNot Nothing Then
                        _CashedChildrenGraphicalGrouping.Add(Grouping)
                    End If
                Next

            End If

            Return _CashedChildrenGraphicalGrouping

        End Get
    End Property

    ''' <summary>
    ''' Flattened list of connections for this object and all nested groupings. Code that needs
    ''' fresh data assigns ListAllConnections() to the field directly instead of relying on this
    ''' lazy getter.
    ''' </summary>
    Private _ConnectionList As List(Of VeltaNoConnection)
    Public ReadOnly Property ConnectionList As List(Of VeltaNoConnection)
        Get
            If _ConnectionList Is Nothing Then _ConnectionList = Me.ListAllConnections()
            Return _ConnectionList
        End Get
    End Property

    ''' <summary>
    ''' Flattened list of connection points, filled lazily or reassigned by the connection update
    ''' routines, which also rebuild the position index from it.
    ''' </summary>
    Private _ConnectionPointList As List(Of VeltaNoConnectionPoint)
    Public ReadOnly Property ConnectionPointList As List(Of VeltaNoConnectionPoint)
        Get
            If _ConnectionPointList Is Nothing Then _ConnectionPointList = Me.ListAllConnectionPoints()
            Return _ConnectionPointList
        End Get
    End Property

    Private _ConnectionPointPositionList As VeltaNoConnectionPointsByPositions
    Public ReadOnly Property ConnectionPointPositionList As VeltaNoConnectionPointsByPositions
        Get
            ' ListConnectionPointsByPosition fills _ConnectionPointPositionList as a side effect,
            ' which is why the getter calls it and then returns the field.
            If _ConnectionPointPositionList Is Nothing Then Me.ListConnectionPointsByPosition(Me.ConnectionPointList)
            Return _ConnectionPointPositionList
        End Get
    End Property

    ''' <summary>
    ''' Cleared at the start of every UpdateConnections run; the same dictionary instance is
    ''' returned to every caller.
    ''' </summary>
    Private _ConnectionsToDelete As Dictionary(Of VeltaNoConnection, VeltaNoConnection) = New Dictionary(Of VeltaNoConnection, VeltaNoConnection)
    Public ReadOnly Property ConnectionsToDelete As Dictionary(Of VeltaNoConnection, VeltaNoConnection)
        Get
            Return _ConnectionsToDelete
        End Get
    End Property


    Private _MoveAfterThumbnailInsert As Boolean
    ''' <summary>
    ''' When True, UpdateConnections returns immediately without touching any connection.
    ''' </summary>
    Public Property MoveAfterThumbnailInsert As Boolean
        Get
            Return _MoveAfterThumbnailInsert
        End Get
        Set(value As Boolean)
            _MoveAfterThumbnailInsert = value
        End Set
    End Property


#End Region

#Region "Display Logic"


    ''' <summary>
    ''' _CashDisplayed holds the last answer read from the 'Displayed' property; a Nothing
    ''' _CashedDisplayedPropertyDefinition marks that answer as stale.
    ''' </summary>
    Private _CashDisplayed As Boolean
    Private _IsDisplayedValueQueryProcessed As Boolean = False
    Private _CashedDisplayedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Decides whether the object is drawn: a session-wide force flag wins, an object inside a
    ''' listed item is judged per listed source object, and otherwise the class's 'Displayed'
    ''' property is read once and cached. Any exception during the read reports the object as
    ''' hidden.
    ''' </summary>
    Public Overrides Property Displayed As Boolean
        Get
            Try
                If VeltaNoGlobalStuff.Session.ForceGraphicalObjectsDisplay Then Return True

                ' Per-list-item visibility is cached separately, per source object, by
                ' GetDisplayedValuePerListedObject.
                If Me.ParentListItem IsNot Nothing Then Return Me.GetDisplayedValuePerListedObject(Me.ParentListItem.SourceObject)

                If _CashedDisplayedPropertyDefinition Is Nothing Then
                    ' Without a class there is no property to read; False is returned without
                    ' caching anything.
                    If Me.Class Is Nothing Then Return False
                    _CashedDisplayedPropertyDefinition = Me.Class.ItemByName("Displayed", True)

                    Dim s As String = _CashedDisplayedPropertyDefinition.getvalue(Me, True).Trim
                    ' The value is trimmed and upper-cased before comparison, so any text other
                    ' than cstVeltaNoTRUE, including an empty value, means hidden.
                    Select Case s.Trim.ToUpper
                        Case cstVeltaNoTRUE
                            _CashDisplayed = True
                        Case Else
                            _CashDisplayed = False
                    End Select
                End If

                Return _CashDisplayed
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            Dim ActualSourceDisplayed As Boolean = value

            ' The property is written only when the new value differs from the cached one or
            ' nothing is cached yet; the definition cache is then dropped so the next read goes
            ' back to the stored value.
            If ActualSourceDisplayed <> _CashDisplayed Or _CashedDisplayedPropertyDefinition Is Nothing Then
                Select Case value
                    Case False
                        Me.Class.ItemByName("Displayed", True).SetValue(Me, cstVeltaNoFALSE)
                    Case True
                        Me.Class.ItemByName("Displayed", True).SetValue(Me, cstVeltaNoTRUE)
                End Select
                _CashedDisplayedPropertyDefinition = Nothing
            End If
        End Set
    End Property

#End Region

#Region "Association"

    ''' <summary>
    ''' Maps each association block in the subtree to a list of work blocks;
    ''' ListAllAssociationBlocks assigns the field itself when it starts a fresh map, and
    ''' UpdateAssociationBlocks replaces it after each update.
    ''' </summary>
    Private _AssociationBlockList As Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock))
    Public ReadOnly Property AssociationBlockList As Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock))
        Get
            If _AssociationBlockList Is Nothing Then _AssociationBlockList = Me.ListAllAssociationBlocks

            Return _AssociationBlockList
        End Get
    End Property

#End Region

#Region "OPR"

    ''' <summary>
    ''' Same list instance for the object's lifetime; ListOPRPententialPositions clears and refills
    ''' it, so a caller holding the reference sees the latest candidates.
    ''' </summary>
    Private _OPRPotentialPositions As List(Of VeltaNoConnectionPoint) = New List(Of VeltaNoConnectionPoint)
    Public ReadOnly Property OPRPotentialPositions As List(Of VeltaNoConnectionPoint)
        Get
            Return _OPRPotentialPositions
        End Get
    End Property

#End Region

#Region "Library"

    ''' <summary>
    ''' With Immediate True only the direct parent is tested; otherwise the parent chain is walked
    ''' upward until a library folder is found or the chain runs out at Nothing.
    ''' </summary>
    Public ReadOnly Property ParentLibraryFolder(Optional ByVal Immediate As Boolean = False) As VeltaNoLibraryFolder
        Get
            Select Case Immediate
                Case True
                    Return TryCast(Me.Parent, VeltaNoLibraryFolder)
                Case Else
                    Dim ParentCursor As VeltaNoObject = Me.Parent

                    Do
                        Dim FoundLibraryFolder As VeltaNoLibraryFolder = TryCast(ParentCursor, VeltaNoLibraryFolder)
                        Select Case True
                            Case FoundLibraryFolder IsNot Nothing
                                Return FoundLibraryFolder
                            ' Each step moves one level up; a Nothing parent ends the loop and the
                            ' property returns Nothing.
                            Case ParentCursor IsNot Nothing
                                ParentCursor = ParentCursor.Parent
                            Case Else
                                Exit Do
                        End Select
                    Loop
            End Select

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParentLibraryClassFolder As VeltaNoLibraryClassFolder
        Get
            Return TryCast(Me.Parent, VeltaNoLibraryClassFolder)
        End Get
    End Property

    ''' <summary>
    ''' True when the root of the tree is a library; AllowSave, CatalogueIDFrozen, DeleteObject,
    ''' MergeLinedUpConnections, DeleteConnectionsWithinWorkBlocks, GetRibbonTemplate and
    ''' SetContextualRevisionIfRequired all branch on it.
    ''' </summary>
    Public ReadOnly Property IsInLibrary As Boolean
        Get
            Select Case TypeOf Me.RootObject Is VeltaNoLibrary
                Case True
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property


#End Region

#Region "Oriented Connections"

    ''' <summary>
    ''' Unlike the other child caches, filled from ChildrenWorkObjects rather than
    ''' ChildrenGraphicalObjects; VerifyOrientedConnections and GetOrientedConnectionByIndex read
    ''' it.
    ''' </summary>
    Private _CashedChildrenOrientedConnections As VeltaNoDictionary
    Public ReadOnly Property ChildrenOrientedConnections As VeltaNoDictionary
        Get
            If _CashedChildrenOrientedConnections Is Nothing Then
                _CashedChildrenOrientedConnections = New VeltaNoDictionary
                For Each Connection As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                    Dim OrientedConnection As VeltaNoOrientedConnection = TryCast(Connection, VeltaNoOrientedConnection)
                    If OrientedConnection IsNot Nothing Then
                        _CashedChildrenOrientedConnections.Add(OrientedConnection)
                    End If
                Next

            End If
            Return _CashedChildrenOrientedConnections
        End Get
    End Property

    ''' <summary>
    ''' Candidate junctions refilled in place by ListOrientedConnectionsPententialPositions and
    ''' searched by GetOrientableConnectionPointsOnPosition.
    ''' </summary>
    Private _OrientedConnectionsPotentialPositions As List(Of VeltaNoOrientableConnectionPoints) = New List(Of VeltaNoOrientableConnectionPoints)
    Public ReadOnly Property OrientedConnectionsPotentialPositions As List(Of VeltaNoOrientableConnectionPoints)
        Get
            Return _OrientedConnectionsPotentialPositions
        End Get
    End Property

#End Region

#Region "IsTopLevel"

    ''' <summary>
    ''' True only when this object is its own top-level graphical parent.
    ''' </summary>
    Public ReadOnly Property IsTopLevelGraphicalObject As Boolean
        Get
            Select Case Me.TopLevelParentGraphicalObject Is Me
                Case True
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#End Region

#Region "Background objects"

    ''' <summary>
    ''' _IsBackgroundObjectCashed tells whether _CashedIsBackgroundObject holds a current answer;
    ''' both reset methods and the setter clear it.
    ''' </summary>
    Private _IsBackgroundObjectCashed As Boolean = False
    Private _CashedIsBackgroundObject As Boolean
    Public Property IsBackgroundObject As Boolean
        Get
            ' A class without a 'Background object' definition yields False, and that answer is
            ' cached like any other.
            If _IsBackgroundObjectCashed = False Then
                Dim Definition As VeltaNoPropertyDefinition = Me.Class.ItemByName("Background object", True)
                Select Case Definition Is Nothing
                    Case True
                        _CashedIsBackgroundObject = False
                    Case Else
                        Select Case Definition.getvalue(Me, True) = cstVeltaNoTRUE
                            Case True
                                _CashedIsBackgroundObject = True
                            Case Else
                                _CashedIsBackgroundObject = False
                        End Select
                End Select

                _IsBackgroundObjectCashed = True
            End If

            Return _CashedIsBackgroundObject
        End Get
        Set(value As Boolean)
            ' With no definition there is nothing to store, so the assignment is ignored.
            Dim Definition As VeltaNoPropertyDefinition = Me.Class.ItemByName("Background object", True)
            If Definition Is Nothing Then Exit Property

            Select Case value
                Case True
                    Definition.SetValue(Me, cstVeltaNoTRUE)
                Case False
                    Definition.SetValue(Me, cstVeltaNoFALSE)
            End Select
            _IsBackgroundObjectCashed = False
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns a new empty dictionary on every call; overrides may supply the actual sub connection
    ''' points.
    ''' </summary>
    Public Overridable ReadOnly Property AllSubConnectionPoints As VeltaNoDictionary
        Get
            Return New VeltaNoDictionary
        End Get
    End Property

    ''' <summary>
    ''' Shared by every graphical object in the process, not held per instance; whoever sets it is
    ''' responsible for clearing it.
    ''' </summary>
    Private Shared _CopyInProcess As Boolean = False
    ''' <summary> Indicates whether the copy of the object (not the paste) is in progress.</summary>  
    ''' <date>8/16/2006 5:14:48 PM</date>
    ''' <remarks>To be refined in order to get an array of objects currently being copied.</remarks>
    Public Shared Property CopyInProcess() As Boolean
        Get
            Return _CopyInProcess
        End Get
        Set(ByVal value As Boolean)
            _CopyInProcess = value
        End Set
    End Property

    ''' <summary>
    ''' Library members are never saved through this path; elsewhere the base decides.
    ''' </summary>
    Public Overrides ReadOnly Property AllowSave As Boolean
        Get
            Select Case Me.IsInLibrary
                Case True
                    Return False
                Case Else
                    Return MyBase.AllowSave
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The catalogue ID is frozen exactly when the object lives in a library.
    ''' </summary>
    Public Overrides ReadOnly Property CatalogueIDFrozen As Boolean
        Get
            Select Case Me.IsInLibrary
                Case True
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private _CashedSubSelectablePropertyDefinition As VeltaNoPropertyDefinition
    ''' <summary>
    ''' Starts from Nothing, which for a Boolean is False; the definition cache, not this value,
    ''' marks whether the flag has been read.
    ''' </summary>
    Private _CashedSubSelectable As Boolean = Nothing
    ''' <summary>
    ''' Same read-once pattern as Displayed, for the 'Sub-selectable' property: only a value equal
    ''' to cstVeltaNoTRUE gives True, and UpdateCashedProperty drops the definition cache when that
    ''' definition changes.
    ''' </summary>
    Public Property SubSelectable As Boolean
        Get
            If _CashedSubSelectablePropertyDefinition Is Nothing Then
                _CashedSubSelectablePropertyDefinition = Me.Class.ItemByName("Sub-selectable", True)
                Dim CssColorString As String = _CashedSubSelectablePropertyDefinition.GetValue(Me, True)
                If CssColorString = cstVeltaNoTRUE Then
                    _CashedSubSelectable = True
                Else
                    _CashedSubSelectable = False
                End If
            End If


            Return _CashedSubSelectable
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes only on a change or when nothing has been read yet, then drops the
            ' definition cache so the next get re-reads.
            If value <> _CashedSubSelectable Or _CashedSubSelectablePropertyDefinition Is Nothing Then

                Select Case value
                    Case True
                        Me.Class.ItemByName("Sub-selectable", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        Me.Class.ItemByName("Sub-selectable", True).SetValue(Me, cstVeltaNoFALSE)
                End Select

                _CashedSubSelectablePropertyDefinition = Nothing
            End If

        End Set
    End Property


    ''' <summary>
    ''' Harness accessory blocks among the child work blocks; because it is derived from
    ''' ChildrenWorkBlocks, only harness accessory blocks that are also child work blocks appear.
    ''' </summary>
    Private _ChildrenHarnessAccessoryBlocks As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenHarnessAccessoryBlocks() As VeltaNoDictionary
        Get
            If _ChildrenHarnessAccessoryBlocks IsNot Nothing Then Return _ChildrenHarnessAccessoryBlocks

            _ChildrenHarnessAccessoryBlocks = New VeltaNoDictionary
            For Each PotentialBlock As VeltaNoWorkBlock In Me.ChildrenWorkBlocks.List
                Dim Block As VeltaNoHarnessAccessoryBlock = TryCast(PotentialBlock, VeltaNoHarnessAccessoryBlock)
                If Block IsNot Nothing Then
                    _ChildrenHarnessAccessoryBlocks.Add(Block)
                End If
            Next

            Return _ChildrenHarnessAccessoryBlocks

        End Get
    End Property


    ''' <summary>
    ''' One brush shared by all instances, built on first use from the session's 'HatchingTexture'
    ''' icon and tiled over a rectangle the size of that image; it is kept for the life of the
    ''' process.
    ''' </summary>
    Private Shared _HatchingTextureBrush As TextureBrush = Nothing
    Public Shared ReadOnly Property HatchingTextureBrush As TextureBrush
        Get
            If _HatchingTextureBrush Is Nothing Then
                Dim TextureImage As Image = VeltaNoGlobalStuff.Session.SystemIcons("HatchingTexture")
                Dim Destrect As New RectangleF(0, 0, TextureImage.Width, TextureImage.Height)
                _HatchingTextureBrush = New TextureBrush(TextureImage, WrapMode.Tile, Destrect)
            End If

            Return _HatchingTextureBrush
        End Get
    End Property


    ''' <summary>
    ''' The navigation set of a graphical object is the object itself alone, added with an empty
    ''' string as second argument into the base's cache field.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            If _CashedNavigationObjects Is Nothing Then
                _CashedNavigationObjects = New VeltaNoDictionary
                _CashedNavigationObjects.Add(Me, "")
            End If
            Return _CashedNavigationObjects
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Construction"


    ''' <summary>
    ''' Without any construction point, a new one is created at the requested coordinates and
    ''' becomes Position; otherwise the existing anchor is moved through its RelativeX and RelativeY
    ''' setters. MustRefresh is passed inverted as the new point's last constructor argument.
    ''' </summary>
    Public Overridable Sub SetPosition(ByVal NewPosition As Point, Optional ByVal MustRefresh As Boolean = True)
        If Me.ConstructionPoints.Count = 0 Then
            Dim ConstancyPoint As New VeltaNoConstructionPoint(Me, "Construction Point", NewPosition.X, NewPosition.Y, False, False, Not MustRefresh)
        Else
            Me.Position.RelativeX(1) = NewPosition.X
            Me.Position.RelativeY(1) = NewPosition.Y
        End If

    End Sub

#End Region

#Region "Cashes"

    ''' <summary> Reset only cashed values.</summary>  
    ''' <date>2/20/2006 4:26:44 PM</date>
    ''' <remarks></remarks>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports False, none of this class's caches are touched and False goes back
        ' to the caller; the AlreadyResetObjects set is handed to the base by reference.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        ' Clears the position, display and child-list caches so each is rebuilt on next access;
        ' the context-position cache is cleared by ResetGraphicalCashes instead.
        _CashedDisplayedArea = Nothing
        _CashedConstructionPoints = Nothing
        _CashedPosition = Nothing
        _CashedStoredPosition = Nothing
        _CashedChildrenWorkBlocks = Nothing
        _CashedChildrenOPRs = Nothing
        _CashedChildrenConnections = Nothing
        _CashedChildrenGraphicalGrouping = Nothing
        _CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)
        _CashedDisplayedPropertyDefinition = Nothing
        _ConnectionPointList = Nothing
        _ConnectionList = Nothing
        _ConnectionPointPositionList = Nothing
        _CashedChildrenOrientedConnections = Nothing
        _CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)
        _IsBackgroundObjectCashed = False
        _CashedSubSelectablePropertyDefinition = Nothing
        _CashedSubCableIndicators = Nothing
        _CashedDisplayedValuePerListedObject = Nothing
        _ChildrenHarnessAccessoryBlocks = Nothing
        _CashedChildrenConnectionPointBlocks = Nothing

        Return True

    End Function

    ''' <summary> Update the cashed values for those objects referencing to this reference property definition.</summary>  
    ''' <date> 28 NOV 2010 </date>
    ''' <remarks></remarks>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        ' The base runs first; then a cached definition that is the changed one is dropped, and a
        ' change to the 'Displayed' definition also resets the graphical caches because what is
        ' drawn depends on it.
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        If ReferencePropertyDefinition Is _CashedDisplayedPropertyDefinition Then
            _CashedDisplayedPropertyDefinition = Nothing
            Me.ResetGraphicalCashes()
        End If

        If ReferencePropertyDefinition Is _CashedSubSelectablePropertyDefinition Then
            _CashedSubSelectablePropertyDefinition = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A narrower reset than ResetCashedValues: only position, display and visibility caches go,
    ''' while the child-type lists stay as they are.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        _CashedPosition = Nothing
        _CashedStoredPosition = Nothing
        _CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)
        ' The context-position cache, keyed by context signature, is rebuilt here and not in
        ' ResetCashedValues.
        _CashedContextPosition = New Dictionary(Of String, Point)
        _IsBackgroundObjectCashed = False
        _CashedDisplayedValuePerListedObject = Nothing
        _CashedDisplayedPropertyDefinition = Nothing

        Return True
    End Function


    ''' <summary>
    ''' Adds a newly attached child to each typed cache that already exists; a cache still at
    ''' Nothing is left alone because its next build will include the child. ContainsKey on the ID
    ''' keeps a child from being listed twice.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        If _CashedConstructionPoints IsNot Nothing Then
            Dim AddedConstructionPoint As VeltaNoConstructionPoint = TryCast(AddedObject, VeltaNoConstructionPoint)
            If AddedConstructionPoint IsNot Nothing Then
                If Not _CashedConstructionPoints.ContainsKey(AddedConstructionPoint.ID) Then _CashedConstructionPoints.Add(AddedConstructionPoint)
            End If
        End If

        If _CashedChildrenWorkBlocks IsNot Nothing Then
            Dim AddedWorkBlock As VeltaNoWorkBlock = TryCast(AddedObject, VeltaNoWorkBlock)
            If AddedWorkBlock IsNot Nothing Then
                If Not _CashedChildrenWorkBlocks.ContainsKey(AddedWorkBlock.ID) Then _CashedChildrenWorkBlocks.Add(AddedWorkBlock)
            End If
        End If

        If _CashedChildrenOPRs IsNot Nothing Then
            Dim AddedOPR As VeltaNoOPR = TryCast(AddedObject, VeltaNoOPR)
            If AddedOPR IsNot Nothing Then
                If Not _CashedChildrenOPRs.ContainsKey(AddedOPR.ID) Then _CashedChildrenOPRs.Add(AddedOPR)
            End If
        End If

        If _CashedChildrenGraphicalGrouping IsNot Nothing Then
            Dim AddedGrouping As VeltaNoGraphicalGrouping = TryCast(AddedObject, VeltaNoGraphicalGrouping)
            If AddedGrouping IsNot Nothing Then
                If Not _CashedChildrenGraphicalGrouping.ContainsKey(AddedGrouping.ID) Then _CashedChildrenGraphicalGrouping.Add(AddedGrouping)
            End If
        End If

        If _CashedChildrenConnections IsNot Nothing Then
            Dim AddedConnection As VeltaNoConnection = TryCast(AddedObject, VeltaNoConnection)
            If AddedConnection IsNot Nothing Then
                If Not _CashedChildrenConnections.ContainsKey(AddedConnection.ID) Then _CashedChildrenConnections.Add(AddedConnection)
            End If
        End If

        If _CashedChildrenOrientedConnections IsNot Nothing Then
            Dim AddedConnection As VeltaNoOrientedConnection = TryCast(AddedObject, VeltaNoOrientedConnection)
            If AddedConnection IsNot Nothing Then
                If Not _CashedChildrenOrientedConnections.ContainsKey(AddedConnection.ID) Then _CashedChildrenOrientedConnections.Add(AddedConnection)
            End If
        End If

        If _ChildrenHarnessAccessoryBlocks IsNot Nothing Then
            Dim AddedBlock As VeltaNoHarnessAccessoryBlock = TryCast(AddedObject, VeltaNoHarnessAccessoryBlock)
            If AddedBlock IsNot Nothing Then
                If Not _ChildrenHarnessAccessoryBlocks.ContainsKey(AddedBlock.ID) Then _ChildrenHarnessAccessoryBlocks.Add(AddedBlock)
            End If
        End If


        If _CashedChildrenConnectionPointBlocks IsNot Nothing Then
            Dim AddedBlock As VeltaNoConnectionPointBlock = TryCast(AddedObject, VeltaNoConnectionPointBlock)
            If AddedBlock IsNot Nothing Then
                If Not _CashedChildrenConnectionPointBlocks.ContainsKey(AddedBlock.ID) Then _CashedChildrenConnectionPointBlocks.Add(AddedBlock)
            End If
        End If

    End Sub

    ''' <summary> Remove an object in the children cashes.</summary>  
    ''' <date>19 DEC 2010</date>
    ''' <remarks>This allows to save a resync in the case the object removed is not subsequently added back.</remarks>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        ' Mirror of AddObjectToChildrenCashes: removes the child from each already built typed
        ' cache so the caches stay usable without a full rebuild.
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        If _CashedConstructionPoints IsNot Nothing Then
            Dim ConstructionPointToDelete As VeltaNoConstructionPoint = TryCast(RemovedObject, VeltaNoConstructionPoint)
            If ConstructionPointToDelete IsNot Nothing Then
                If _CashedConstructionPoints.ContainsKey(ConstructionPointToDelete.ID) Then
                    _CashedConstructionPoints.Remove(ConstructionPointToDelete)
                End If
            End If
        End If


        If _CashedChildrenWorkBlocks IsNot Nothing Then
            Dim BlockToDelete As VeltaNoWorkBlock = TryCast(RemovedObject, VeltaNoWorkBlock)
            If BlockToDelete IsNot Nothing Then
                If _CashedChildrenWorkBlocks.ContainsKey(BlockToDelete.ID) Then
                    _CashedChildrenWorkBlocks.Remove(BlockToDelete)
                End If
            End If
        End If


        If _CashedChildrenOPRs IsNot Nothing Then
            Dim OPRToDelete As VeltaNoOPR = TryCast(RemovedObject, VeltaNoOPR)
            If OPRToDelete IsNot Nothing Then
                If _CashedChildrenOPRs.ContainsKey(OPRToDelete.ID) Then
                    _CashedChildrenOPRs.Remove(OPRToDelete)
                End If
            End If
        End If

        If _CashedChildrenGraphicalGrouping IsNot Nothing Then
            Dim GroupingToDelete As VeltaNoGraphicalGrouping = TryCast(RemovedObject, VeltaNoGraphicalGrouping)
            If GroupingToDelete IsNot Nothing Then
                If _CashedChildrenGraphicalGrouping.ContainsKey(GroupingToDelete.ID) Then
                    _CashedChildrenGraphicalGrouping.Remove(GroupingToDelete)
                End If
            End If
        End If

        If _CashedChildrenConnections IsNot Nothing Then
            Dim ConnectionsToDelete As VeltaNoConnection = TryCast(RemovedObject, VeltaNoConnection)
            If ConnectionsToDelete IsNot Nothing Then
                If _CashedChildrenConnections.ContainsKey(ConnectionsToDelete.ID) Then
                    _CashedChildrenConnections.Remove(ConnectionsToDelete)
                End If
            End If
        End If

        If _CashedChildrenOrientedConnections IsNot Nothing Then
            Dim ConnectionsToDelete As VeltaNoOrientedConnection = TryCast(RemovedObject, VeltaNoOrientedConnection)
            If ConnectionsToDelete IsNot Nothing Then
                If _CashedChildrenOrientedConnections.ContainsKey(ConnectionsToDelete.ID) Then
                    _CashedChildrenOrientedConnections.Remove(ConnectionsToDelete)
                End If
            End If
        End If

        If _ChildrenHarnessAccessoryBlocks IsNot Nothing Then
            Dim BlockToDelete As VeltaNoHarnessAccessoryBlock = TryCast(RemovedObject, VeltaNoHarnessAccessoryBlock)
            If BlockToDelete IsNot Nothing Then
                If _ChildrenHarnessAccessoryBlocks.ContainsKey(BlockToDelete.ID) Then
                    _ChildrenHarnessAccessoryBlocks.Remove(BlockToDelete)
                End If
            End If
        End If


        If _CashedChildrenConnectionPointBlocks IsNot Nothing Then
            Dim BlockToDelete As VeltaNoConnectionPointBlock = TryCast(RemovedObject, VeltaNoConnectionPointBlock)
            If BlockToDelete IsNot Nothing Then
                If _CashedChildrenConnectionPointBlocks.ContainsKey(BlockToDelete.ID) Then
                    _CashedChildrenConnectionPointBlocks.Remove(BlockToDelete)
                End If
            End If
        End If

    End Sub

#End Region

#Region "Children objects methods"

    ''' <summary>
    ''' Creates a construction point at the given coordinates, passing this object as its parent and
    ''' 'Construction Point' as its name.
    ''' </summary>
    Public Overridable Function AddConstructionPoint(CurrentPoint As Point) As VeltaNoConstructionPoint
        Return New VeltaNoConstructionPoint(Me, "Construction Point", CurrentPoint.X, CurrentPoint.Y)
    End Function

#End Region

#Region "Selection"

    ''' <summary> Returns true if a point is contained in a selection area.</summary>  
    ''' <date> 18/03/2007 17:30:39 </date>
    ''' <remarks></remarks>
    Protected Function IsPointWithinSelectionArea(ByVal InputPoint As Point, ByVal SelectionArea As Rectangle) As Boolean
        ' Normalises a selection rectangle dragged leftward or upward, which has a negative width
        ' or height, before hit testing. X = 100 with Width = -40 gives Right = 60, so the tested
        ' rectangle starts at 60 with width 40 and covers 60 to 100.
        Dim StartX As Integer
        If SelectionArea.Width >= 0 Then
            StartX = SelectionArea.X
        Else
            StartX = SelectionArea.Right
        End If

        Dim StartY As Integer
        If SelectionArea.Height >= 0 Then
            StartY = SelectionArea.Y
        Else
            StartY = SelectionArea.Bottom
        End If


        Dim EditedSelectionArea As New Rectangle(StartX, StartY, Math.Abs(SelectionArea.Width), Math.Abs(SelectionArea.Height))


        Return VeltaNoCommonControlTools.HitTest(InputPoint, EditedSelectionArea)

    End Function


#End Region

#Region "Rotating screen display"

    ''' <summary> Calculate the angle in degrees between two lines.</summary>  
    ''' <date> 28 NOV 2010 </date>
    ''' <remarks></remarks>
    Public Shared Function GetAngleBetweenLines(ByVal StartPoint As Point, _
                                            ByVal center As Point, ByVal EndPoint As Point, Optional AllowNegativeAngle As Boolean = False) As Single
        ' Atan2 gives each line's direction from the centre in radians, between -π and π, and the
        ' result is the sweep from the start line to the end line. With centre (0,0), start (10,0)
        ' and end (0,10) the sweep is π/2, i.e. 90; swapping start and end gives -90, turned into
        ' 270 unless AllowNegativeAngle is set.
        Dim StartAngle As Double = Math.Atan2(StartPoint.Y - center.Y, StartPoint.X - center.X)
        Dim EndAngle As Double = Math.Atan2(EndPoint.Y - center.Y, EndPoint.X - center.X)

        Dim CurrentSwapAngleInRad As Double = EndAngle - StartAngle
        ' Only a negative sweep is wrapped by one full turn, so without AllowNegativeAngle results
        ' lie from 0 up to but not including 360.
        If CurrentSwapAngleInRad < 0 And Not AllowNegativeAngle Then
            CurrentSwapAngleInRad = 2 * Math.PI + CurrentSwapAngleInRad
        End If

        Dim CurrentSwapAngleInDegrees As Double = (180 * CurrentSwapAngleInRad / Math.PI)
        Return CurrentSwapAngleInDegrees
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' Empty in this class; overrides add any work needed once creation is complete.
    ''' </summary>
    Public Overridable Sub FinaliseCreation(Optional ByVal UI As VeltaNoInterfaces.IVeltaNoUI = Nothing)

    End Sub

#End Region

#Region "Draw"

    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, _
                              ByVal GraphicalDisplayGraphics As Graphics, _
                              ByVal ZoomRatio As Single, _
                              ByVal ShowGrid As Boolean, _
                              ByVal BackColor As Color, _
                              Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                              Optional ByVal ConsiderScale As Boolean = True, _
                              Optional ByVal ForThumbnail As Boolean = False, _
                              Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                              Optional ByVal SourceScale As Single = 1, _
                              Optional SourcePosition As Point = Nothing, _
                              Optional MarginOffSet As Point = Nothing)


        ' Hidden objects and, during print drawing, non-printable objects draw nothing at all.
        If Not Me.Displayed Then Exit Sub
        If Not Me.Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then Exit Sub

        ' Connection dots and harness accessory blocks are drawn only by the top-level element,
        ' using the flattened ConnectionList and position index of its whole subtree, so they
        ' appear once per drawing.
        If Me.TopLevelParentGraphicalElement Is Me Then
            Me.DrawConnectionDots(GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, MarginOffSet)
            Me.DrawConnectionHarnessAccessoryBlocks(GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, MarginOffSet)
        End If

    End Sub

    ''' <summary>
    ''' Draws harness sleeving for every connection in the subtree in two passes: all outer
    ''' sleevings first, then all inner ones, so no inner sleeving is covered by a later outer one.
    ''' Each connection is drawn in the context [this object, connection] with scale 1 and no source
    ''' position.
    ''' </summary>
    Public Sub DrawHarnessSleeving(ByVal GraphicalDisplayGraphics As Graphics, _
                                    ByVal ZoomRatio As Single, _
                                    ByVal ShowGrid As Boolean, _
                                    ByVal BackColor As Color, _
                                    Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                    Optional ByVal ConsiderScale As Boolean = True, _
                                    Optional ByVal ForThumbnail As Boolean = False, _
                                    Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                                    Optional ByVal SourceScale As Single = 1, _
                                    Optional ByVal SourcePosition As Point = Nothing, _
                                    Optional MarginOffSet As Point = Nothing)

        Dim BaseContext As New VeltaNoDictionary
        BaseContext.Add(Me)

        For Each Connection As VeltaNoConnection In Me.ConnectionList
            Dim ConnectionContext As New VeltaNoDictionary(BaseContext)
            ConnectionContext.Add(Connection)
            Connection.DrawOuterHarnessBranchSleeving(ConnectionContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, 1, Nothing, MarginOffSet)
        Next

        For Each Connection As VeltaNoConnection In Me.ConnectionList
            Dim ConnectionContext As New VeltaNoDictionary(BaseContext)
            ConnectionContext.Add(Connection)
            Connection.DrawInnerHarnessBranchSleeving(ConnectionContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, 1, Nothing, MarginOffSet)
        Next

    End Sub

    ''' <summary> Draw the glyph in absence of an active UI.</summary>  
    ''' <date> 13 NOV 2008 </date>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, _
                                                     ByVal GraphicalDisplayGraphics As Graphics, _
                                                     ByVal ZoomRatio As Single, _
                                                      ByVal BackColor As Color, _
                                                     ByVal ForActiveView As Boolean, _
                                                     Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)


        ' The parent grouping draws itself around a selected child; without a grouping, or with
        ' DrawParentGrouping False, nothing is drawn here.
        If DrawParentGrouping Then
            If Me.ParentGraphicalGrouping IsNot Nothing Then Me.ParentGraphicalGrouping.DrawFromSelectedChild(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, DrawingAreaOffSet, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        End If
    End Sub


    ''' <summary>
    ''' Fits the displayed area into the thumbnail rectangle with one uniform scale, centres it
    ''' along the axis with room to spare and draws it with Y pointing up. A 100x50 thumbnail and a
    ''' 200x200 area give ratios 0.5 and 0.25, so the scale is 0.25 and the horizontal margin is
    ''' (100 - 50) / 2 = 25.
    ''' </summary>
    Public Overridable Sub DrawThumbnail(ByVal ThumbnailViewerGraphics As Graphics, _
                                        ByVal ThumbnailDisplayArea As Rectangle, BackColor As Color, ByVal ThumbnailViewerHeight As Integer)
        ' An empty displayed area leaves nothing to fit, so nothing is drawn.
        If Me.DisplayedArea.Width = 0 Then Exit Sub
        If Me.DisplayedArea.Height = 0 Then Exit Sub


        Dim CopyThumbnailDisplayedArea As Rectangle = Me.GetAdjustedDisplayedArea(Me.DisplayedArea)

        Dim PercentageWidthUsed As Double = CType(ThumbnailDisplayArea.Width / CopyThumbnailDisplayedArea.Width, Double)
        Dim PercentageHeightUsed As Double = CType(ThumbnailDisplayArea.Height / CopyThumbnailDisplayedArea.Height, Double)

        Dim ScaleMarginOffSetX As Integer = 0
        Dim ScaleMarginOffSetY As Integer = 0


        Dim ScaleRatio As Single
        ' The smaller ratio wins so the whole area fits; the other axis gets the centring margin.
        If PercentageWidthUsed > PercentageHeightUsed Then
            ScaleRatio = PercentageHeightUsed
            ScaleMarginOffSetX = (ThumbnailDisplayArea.Width - CopyThumbnailDisplayedArea.Width * ScaleRatio) / 2
        Else
            ScaleRatio = PercentageWidthUsed
            ScaleMarginOffSetY = (ThumbnailDisplayArea.Height - CopyThumbnailDisplayedArea.Height * ScaleRatio) / 2
        End If


        ' The offset first cancels the area's own origin at the chosen scale, then moves it to the
        ' thumbnail's corner plus the centring margin.
        Dim DrawingAreaOffSet As New Point(0 - CInt(CopyThumbnailDisplayedArea.X * ScaleRatio), 0 - CInt(CopyThumbnailDisplayedArea.Y * ScaleRatio))
        DrawingAreaOffSet.Offset(New Point(ThumbnailDisplayArea.X + ScaleMarginOffSetX, ThumbnailDisplayArea.Y + ScaleMarginOffSetY))

        ' The Y offset is recomputed for the flipped axis that InvertGraphicsCoordinates sets up
        ' next, measured from ThumbnailViewerHeight.
        DrawingAreaOffSet.Y = ThumbnailViewerHeight - (DrawingAreaOffSet.Y + CInt(CopyThumbnailDisplayedArea.Y * ScaleRatio)) - CInt((CopyThumbnailDisplayedArea.Height + Me.DisplayedArea.Y) * ScaleRatio)


        InvertGraphicsCoordinates(ThumbnailViewerGraphics, ThumbnailViewerHeight)

        Dim NewContext As New VeltaNoDictionary
        NewContext.Add(Me)


        ' Draws in a context holding only this object, without grid, with scale considered and the
        ' thumbnail flag set.
        Me.Draw(NewContext, ThumbnailViewerGraphics, ScaleRatio, False, BackColor, DrawingAreaOffSet, True, True)

        ' Removes the flip so later drawing on the same Graphics uses normal coordinates.
        ThumbnailViewerGraphics.ResetTransform()

    End Sub

    ''' <summary>
    ''' Sets a transform that mirrors Y inside a viewer of the given height. The translation is
    ''' prepended to the mirror, so y becomes -(y - H) = H - y: y = 0 lands at H and y = H lands at
    ''' 0.
    ''' </summary>
    Public Sub InvertGraphicsCoordinates(ByVal ThumbnailViewerGraphics As Graphics, ByVal ThumbnailViewerHeight As Integer)
        Dim Matrice As New Matrix(1, 0, 0, -1, 0, 0)
        Matrice.Translate(0, 0 - ThumbnailViewerHeight)
        ThumbnailViewerGraphics.Transform = Matrice
    End Sub
    ''' <summary>
    ''' Sets the identity transform shifted by the height, so every y becomes y + H; it replaces
    ''' whatever transform was there.
    ''' </summary>
    Public Sub ReplaceGraphicsCoordinates(ByVal ThumbnailViewerGraphics As Graphics, ByVal ThumbnailViewerHeight As Integer)
        Dim Matrice As New Matrix(1, 0, 0, 1, 0, 0)
        Matrice.Translate(0, ThumbnailViewerHeight)
        ThumbnailViewerGraphics.Transform = Matrice
    End Sub

#End Region

#Region "Move"

    ''' <summary>
    ''' Converts the screen delta into the anchor's rotated frame through Position.GetRotatedPoint,
    ''' then moves only the anchor point, passing True for ParentMove. Any exception, including a
    ''' missing Position, ends the move silently.
    ''' </summary>
    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, _
                            ByVal InputRelativeDelta As Point, _
                            ByVal ZoomRatio As Single, _
                            ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, _
                            Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, _
                            Optional ByVal ParentMove As Boolean = False, _
                            Optional ByVal MustRaiserefresh As Boolean = True)

        Try

            InputRelativeDelta = Me.Position.GetRotatedPoint(Context, InputRelativeDelta, True)
            Me.Position.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, True, MustRaiserefresh)

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Construction Menus"

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        ' A caller may pass a template to extend; otherwise a fresh one is created, and the base
        ' adds its items before this class adds its own.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)


        ' Bring-to-front and send-to-back appear only for objects outside a library that have a
        ' graphical parent to reorder within.
        If Not Me.IsInLibrary AndAlso Not Me.ParentGraphicalObject Is Nothing Then
            Dim DrawingRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")


            Dim EditionRibbonSection As VeltaNoRibbonTabSection = DrawingRibbonTab.GetOrCreateSection("Edition", "")
            EditionRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstBringToFront, _
                                                VeltaNoRibbonItem.Sizes.Medium, _
                                                "Bring to front", _
                                                Me, cstBringToFront, True)
            EditionRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstSendToBack, _
                                                VeltaNoRibbonItem.Sizes.Medium, _
                                                "Send to back", _
                                                Me, cstSendToBack, True)

        End If

        ' Whatever section the base put the 'Show graphical representations' query item in, it is
        ' removed for graphical objects.
        Dim SnapShotRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Show graphical representations")

        If SnapShotRibbonItem IsNot Nothing Then
            SnapShotRibbonItem.ParentRibbonTabSection.RemoveRibbonItemByFunctionCall("ExecuteQuery|Show graphical representations")
        End If

        Return UIMenuAndRibbonTemplate

    End Function

    ''' <summary> Execute function called for a given menu.</summary>  
    ''' <date>15/05/2006 20:09:23</date>
    ''' <remarks></remarks>
    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' Dispatches the three commands handled at this level and hands anything else to the base.
        Select Case RibbonItem.FunctionCall
            Case Is = cstRemoveFromGrouping

                ' Removing from a grouping is refused with a message when the root belongs to a
                ' package or the revision is locked; nothing is changed in either case.
                If Me.RootObject IsNot Nothing AndAlso Me.RootObject(True).IsPackage Then
                    VeltaNoGlobalStuff.Session.ShowMessage(Me.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", _
        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    Exit Select
                End If

                If Me.IsObjectRevisionLocked(Nothing, False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
                    VeltaNoGlobalStuff.Session.ShowMessage("The current item revision is locked.  Can't create new option.", _
        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    Exit Select
                End If

                Me.RemoveFromGraphicalGrouping()

            Case Is = cstBringToFront

                ' The reorder is bracketed by InitialiseUserFunctionCall and
                ' CloseUserFunctionCall, so the two calls must stay paired around it.
                Me.InitialiseUserFunctionCall(cstBringToFront, True)
                Me.BringToFront()
                Me.CloseUserFunctionCall(cstBringToFront, False)

            Case Is = cstSendToBack

                Me.InitialiseUserFunctionCall(cstSendToBack, True)
                Me.SendToBack()
                Me.CloseUserFunctionCall(cstSendToBack, False)


            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem)
        End Select
    End Sub

    ''' <summary>
    ''' Inside a layout block the stacking order is reversed: the request becomes SendToBack with
    ''' ForLayoutBlock True, which skips the redirection and reorders directly. Elsewhere the object
    ''' is moved with MoveChild and Nothing as the reference sibling.
    ''' </summary>
    Protected Overridable Sub BringToFront(Optional ByVal ForLayoutBlock As Boolean = False)
        Select Case Me.ParentLayoutBlock IsNot Nothing And Not ForLayoutBlock
            Case True
                Me.SendToBack(True)
            Case Else
                Me.Parent.MoveChild(Me, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Mirror of BringToFront: inside a layout block it calls BringToFront(True); otherwise the
    ''' object is moved to the slot of the first sibling in Children.
    ''' </summary>
    Protected Overridable Sub SendToBack(Optional ByVal ForLayoutBlock As Boolean = False)
        Select Case Me.ParentLayoutBlock IsNot Nothing And Not ForLayoutBlock
            Case True
                Me.BringToFront(True)
            Case Else
                Dim FirstSibling As VeltaNoObject = Me.Parent.Children.List(0)

                ' Already first means already at the back, so no move is made.
                If (Not FirstSibling Is Me) Then
                    Me.Parent.MoveChild(Me, FirstSibling)
                End If
        End Select

    End Sub

#End Region

#Region "Graphical Grouping"

    ''' <summary>
    ''' Lifts this object out of its grouping and cleans the grouping up: a single remaining sibling
    ''' is lifted out too, and a grouping left empty is deleted. With two members, removing one
    ''' leaves one, that one is also removed, the count reaches zero and the grouping is deleted.
    ''' </summary>
    Public Sub RemoveFromGraphicalGrouping()

        ' The grouping is captured first because the removal deletes this object, after which
        ' ParentGraphicalGrouping can no longer be read from it.
        Dim ParentGrouping As VeltaNoGraphicalGrouping = Me.ParentGraphicalGrouping

        If ParentGrouping Is Nothing Then Exit Sub

        RemoveFromParentGraphicalObject()

        ' A grouping with one member left no longer groups anything, so that sibling goes to the
        ' top level as well.
        If ParentGrouping.ChildrenGraphicalObjects.Count = 1 Then
            Dim SiblingObject As VeltaNoGraphicalObject = ParentGrouping.ChildrenGraphicalObjects.List(0)
            SiblingObject.RemoveFromParentGraphicalObject()
        End If

        ' The count is read again, after the sibling's own removal.
        If ParentGrouping.ChildrenGraphicalObjects.Count = 0 Then
            ParentGrouping.DeleteObject(False)
        End If


    End Sub

#End Region

#Region "Blocks"

    ''' <summary>
    ''' Acts only when the direct parent is a graphical block, using the same copy, paste and delete
    ''' sequence as for groupings.
    ''' </summary>
    Public Sub RemoveFromBlock()
        If Me.ParentGraphicalBlock Is Nothing Then Exit Sub
        RemoveFromParentGraphicalObject()
    End Sub

#End Region

#Region "Connection Points"

    ''' <summary>
    ''' Moves the object to the top level by copy and paste rather than by re-parenting: it records
    ''' the absolute position, copies itself, pastes at the top level, places the pasted copy at
    ''' that position with the parent block's angle and deletes itself. The pasted copy is a new
    ''' object, so references held to this one do not follow it.
    ''' </summary>
    Private Sub RemoveFromParentGraphicalObject()

        If Me.TopLevelParentGraphicalElement Is Me.ParentGraphicalElement Then Me.DeleteObject(False)
        If Me.TopLevelParentGraphicalElement Is Me Then Exit Sub

        'Get current absolute position.
        Dim DeletedPositionX As Integer = Me.DisplayedPosition(Me.TopLevelParentGraphicalElement, False, True).X
        Dim DeletedPositionY As Integer = Me.DisplayedPosition(Me.TopLevelParentGraphicalElement, False, True).Y

        'Copy Self
        Me.InternalCopy()

        ' Paste at top level.
        Dim PastedObjects As List(Of VeltaNoObject) = Me.TopLevelParentGraphicalElement.Paste(True)
        ' Nothing pasted, or a non-graphical first result, leaves the method before the original
        ' is deleted.
        If PastedObjects.Count = 0 Then Exit Sub
        Dim PastedGraphicalObject As VeltaNoGraphicalObject = TryCast(PastedObjects(0), VeltaNoGraphicalObject)

        If PastedGraphicalObject Is Nothing Then Exit Sub

        ' The absolute position measured before the copy is written into the pasted anchor, so the
        ' copy appears where the original was displayed.
        PastedGraphicalObject.Position.RelativeX(1) = DeletedPositionX
        PastedGraphicalObject.Position.RelativeY(1) = DeletedPositionY
        PastedGraphicalObject.Angle = Me.ParentGraphicalBlock.Angle

        ' Delete self.
        Me.DeleteObject(False)
        Session.RefreshUIsSelectedObjects()
    End Sub

    ''' <summary>
    ''' True when any selected UI item is a graphical editor item whose source object is this
    ''' instance; comparison is by reference.
    ''' </summary>
    Protected Function IsSelected(ByVal SelectedObjects As List(Of VeltaNoInterfaces.IVeltaNoUIItem)) As Boolean


        For Each SelectedObject As VeltaNoInterfaces.IVeltaNoUIItem In SelectedObjects

            Dim VeltaNoItem As VeltaNoInterfaces.IVeltaNoGraphicalEditorItem = TryCast(SelectedObject, VeltaNoInterfaces.IVeltaNoGraphicalEditorItem)
            ' Selected items that are not editor items are skipped, and the search goes on
            ' with the next item.
            If VeltaNoItem Is Nothing Then Continue For

            If VeltaNoItem.SourceVeltaNoObject Is Me Then Return True
        Next

        Return False
    End Function


#End Region

#Region "Construction Grid"

    ''' <summary> Return the a point based on the grid step and snapstatus.</summary>  
    Public Overrides Function GetPointSnappedToGrid(ByVal SourcePosition As Point, _
                                          ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, _
                                   ByVal GraphicalContext As VeltaNoDictionary, _
                                   ByVal MouseOffSetWithMovedObjectPosition As Point, _
                                          Optional ByVal SkipExtendedAxisSnap As Boolean = False, _
                                          Optional ByRef WasSnappedToExtendedAxis As Boolean = Nothing) As Point

        ' With snapping off, the base's answer is returned unchanged.
        If SnapStatus = VeltaNoGraphicalElement.GridSnapStatuses.None Then
            Return MyBase.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)

        End If

        ' The base runs first so extended-axis snapping takes precedence; the grid rounding below
        ' applies only when it reports no such snap.
        Dim SnappedToGridPosition As Point = MyBase.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
        'If an snapped to a extended axis, return the point provided by the snapping function.
        If WasSnappedToExtendedAxis Then Return SnappedToGridPosition

        ' Each coordinate is rounded to the nearest multiple of the step, and CInt rounds halves
        ' to even: with a step of 10, x = 35 gives 3.5, rounded to 4, so 40, but x = 25 gives 2.5,
        ' rounded to 2, so 20. Sub-grid snapping divides the step by SubGridDevider first.
        Dim GridStep As Double = Me.Environment(True).GridStep
        If SnapStatus = VeltaNoGraphicalElement.GridSnapStatuses.SnapToSubGrid Then GridStep /= Me.Environment(True).SubGridDevider

        Dim GridStepsOnX As Integer = CInt(SourcePosition.X / GridStep)
        Dim GridStepsOnY As Integer = CInt(SourcePosition.Y / GridStep)

        Dim SourcePositionXSnappedToGrid As Integer = CInt(GridStepsOnX * GridStep)
        Dim SourcePositionYSnappedToGrid As Integer = CInt(GridStepsOnY * GridStep)

        SnappedToGridPosition = New Point(SourcePositionXSnappedToGrid, SourcePositionYSnappedToGrid)

        Return SnappedToGridPosition

    End Function

#End Region

#Region "Block Positions"

    ''' <summary>
    ''' Returns the centre of the displayed area in the given context: the area's location shifted
    ''' by the context position, plus half its width and height. An area at (-10,-20) sized 40x60
    ''' with context position (100,100) gives (110,110).
    ''' </summary>
    Public Function GetBlockMiddlePoint(ByVal GraphicalContext As VeltaNoDictionary) As Point
        Dim CurrentBlockMiddlePoint As New Point(0, 0)

        Dim TopLeftPosition As Point = Me.DisplayedArea.Location
        TopLeftPosition.Offset(Me.GetContextPosition(GraphicalContext))

        CurrentBlockMiddlePoint.X = TopLeftPosition.X + CInt((Me.DisplayedArea.Right - Me.DisplayedArea.X) / 2)
        CurrentBlockMiddlePoint.Y = TopLeftPosition.Y + CInt((Me.DisplayedArea.Bottom - Me.DisplayedArea.Y) / 2)

        Return CurrentBlockMiddlePoint
    End Function

#End Region

#Region "Save"

    ''' <summary> Save the object and created files.</summary>  
    ''' <date>8/20/2006 6:36:06 PM</date>
    ''' <remarks></remarks>
    Public Overrides Function Save(Optional ByVal Overwrite As Boolean = True, _
    Optional ByVal RaiseRefresh As Boolean = True, _
    Optional ByVal ShowMessageSavedOK As Boolean = True, _
    Optional ByVal ForSaveAs As Boolean = False, _
    Optional ByVal SkipReplace As Boolean = False) As Boolean

        ' An object directly under the session is forced to (0,0) before its position is captured,
        ' so it also gets (0,0) back after the save.
        If Me.Parent Is Me.Session Then Me.StoredPosition = New Point(0, 0)
        Dim TempPosition As Point = Me.StoredPosition
        Dim TempAngle As Integer = Me.Angle
        ' Position and angle are zeroed while the base save runs, so the saved definition sits
        ' at the origin with no rotation. Afterwards the position and angle are written back
        ' onto the object returned by RefreshObject.
        Me.StoredPosition = New Point(0, 0)
        Me.Angle = 0

        ' Refresh and the base's own success message are suppressed; this method shows its own
        ' message afterwards.
        Dim ReturnValue As Boolean = MyBase.Save(Overwrite, False, False, ForSaveAs, SkipReplace)

        ' Position and angle are restored on the object returned by RefreshObject, which may be a
        ' different instance from this one.
        Dim SavedGraphicalObject As VeltaNoGraphicalObject = TryCast(Me.RefreshObject, VeltaNoGraphicalObject)

        If SavedGraphicalObject IsNot Nothing Then SavedGraphicalObject.StoredPosition = TempPosition
        If SavedGraphicalObject IsNot Nothing Then SavedGraphicalObject.Angle = TempAngle

        If ShowMessageSavedOK And ReturnValue Then
            ' The saved object's catalogue ID is added as the 'CatalogueID' prompt variable before
            ' the save message is shown.
            Session.Prompts.Variables.Add("CatalogueID", SavedGraphicalObject.CatalogueIDProperty.getvalue(SavedGraphicalObject, True))
            Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_SaveMessage"))
        End If


        Return ReturnValue

    End Function

#End Region

#Region "Connections"

    ''' <summary>
    ''' Normalises the wiring of a sheet or grouping after edits. It builds the flat lists and the
    ''' position index, deletes zero-length connections, merges lined-up ones, resolves each
    ''' connection point lying on a connection, deletes connections inside work blocks, then
    ''' recomputes OPR and oriented-connection candidates and verifies oriented connections.
    ''' Session.UpdateConnectionsInProgress is held True during the work.
    ''' </summary>
    Public Overridable Sub UpdateConnections()
        'Exit if object belongs to a locked revision
        If Me.RootObject IsNot Nothing AndAlso Me.RootObject.IsObjectRevisionLocked(Me.RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then Exit Sub

        Dim ActualSheet As VeltaNoSheet = TryCast(Me, VeltaNoSheet)
        Dim ActualGroup As VeltaNoGraphicalGrouping = TryCast(Me, VeltaNoGraphicalGrouping)

        ' Only sheets and groupings hold connections to normalise; every other graphical object
        ' returns here.
        If ActualSheet Is Nothing And ActualGroup Is Nothing Then Exit Sub
        'Connection update not required for libraries.
        If TypeOf Me.RootObject Is VeltaNoLibrary Then Exit Sub

        'Connection update not required for loaded packages.
        If Me.Environment(True).IsPackage Then Exit Sub

        ' Connection update not required if a plc terminal symbol is being 
        ' automatically created.
        If VeltaNoGraphicalPLCModule.PLCTerminalSymbolAutomaticInsertionInProgress Then Exit Sub

        ' Connection update not required if a block is being 
        ' automatically created.
        If Me.MoveAfterThumbnailInsert Then Exit Sub

        ' State from a previous run is dropped before anything else.
        Me.ConnectionsToDelete.Clear()

        ' The list is rebuilt directly into the field so stale lazy values are not used.
        _ConnectionList = Me.ListAllConnections()

        'Exit if there are no connections on the object.
        If Me.ConnectionList.Count = 0 Then Exit Sub

        _ConnectionPointList = Me.ListAllConnectionPoints()

        Me.ListConnectionPointsByPosition(Me.ConnectionPointList)

        ' The session flag is cleared again after the Try block and on the incompatible-connection
        ' exit.
        Session.UpdateConnectionsInProgress = True

        'First delete all zero length connections
        Me.DeleteZeroLengthConnections()

        'Then sort connections lined up
        Me.MergeLinedUpConnections()

        Try
            'Then look for connection points overlapping connections
            Dim MovedObjects As New VeltaNoDictionary
            MovedObjects.Add(Me)

            ' Both loops use indexes checked against the live list counts after each step, because
            ' deletions and splits inside the body shrink or grow ConnectionList and
            ' ConnectionPointList while they are walked.
            Dim ParentIndex As Integer = 0
            Do
                Dim ConnectionPointToCheck As VeltaNoConnectionPoint = Me.ConnectionPointList(ParentIndex)

                ' Invalid points are skipped; validity is checked again before each connection
                ' because deletions in the body can invalidate the point.
                If ConnectionPointToCheck.IsValid Then
                    Dim ChildIndex As Integer = 0
                    Do
                        If ConnectionPointToCheck.IsValid Then
                            Dim ConnectionToCheck As VeltaNoConnection = Me.ConnectionList(ChildIndex)

                            If ConnectionToCheck.IsValid Then

                                ' Work is needed only when ConnectionPointOverlaps reports the
                                ' point lying on ConnectionToCheck within this object's frame.
                                If ConnectionToCheck.ConnectionPointOverlaps(Me, ConnectionPointToCheck) Then
                                    Dim ParentConnection As VeltaNoConnection = TryCast(ConnectionPointToCheck.Parent, VeltaNoConnection)
                                    If ParentConnection IsNot Nothing Then

                                        ' For a point that ends a connection, three points are
                                        ' compared: the far end of the point's own connection, the
                                        ' end of ConnectionToCheck touching that connection, and
                                        ' the other end of ConnectionToCheck.
                                        Dim OverlappedConnectionPoint As VeltaNoConnectionPoint = ParentConnection.GetOtherConnectionPoint(ConnectionPointToCheck)
                                        Dim OverlappingConnectionOverlappedConnectionPoint As VeltaNoConnectionPoint = ConnectionToCheck.GetOverlappingConnectionPoint(Me, ParentConnection)
                                        Dim OverlappingConnectionNotOnOverlappedPoint As VeltaNoConnectionPoint = ConnectionToCheck.GetOtherConnectionPoint(OverlappingConnectionOverlappedConnectionPoint)

                                        ' Incompatible connections are not joined: the user is
                                        ' told, the last action is undone, the session flag is
                                        ' cleared and the whole update stops.
                                        If ParentConnection.IsCompatibleWith(ConnectionToCheck) = False Then
                                            Session.ShowMessage("You are attempting to connect together incompatible connections.<br>Operation cancelled.", _
                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                                            Session.Undo()
                                            Session.UpdateConnectionsInProgress = False
                                            Exit Sub
                                        End If

                                        ' Both ends of the point's connection lie on
                                        ' ConnectionToCheck, so that connection is fully covered
                                        ' and is deleted.
                                        If ConnectionToCheck.ConnectionPointOverlaps(Me, OverlappedConnectionPoint) Then
                                            ParentConnection.DeleteObject(False)
                                            Me.ConnectionList.Remove(ParentConnection)
                                        ElseIf ParentConnection.ConnectionPointOverlaps(Me, OverlappingConnectionNotOnOverlappedPoint) = True Then
                                            ' ConnectionToCheck's far end lies on the point's
                                            ' connection, so ConnectionToCheck is the covered one
                                            ' and is deleted instead.
                                            ConnectionToCheck.DeleteObject(False)
                                            Me.ConnectionList.Remove(ConnectionToCheck)
                                        ElseIf ConnectionToCheck.ShareOrientationWith(Me, ParentConnection) = True Then

                                            ' Collinear partial overlap: the shared end of
                                            ' ConnectionToCheck is moved to the far end of the
                                            ' point's connection, extending it over both, and the
                                            ' point's connection is deleted.
                                            Dim CurrentConnectionPoint As VeltaNoConnectionPoint = ConnectionToCheck.GetOverlappingConnectionPoint(Me, ParentConnection)
                                            If CurrentConnectionPoint IsNot Nothing Then
                                                ' A point whose position key is missing from the
                                                ' index forces a rebuild before the lookup.
                                                If Not Me.ConnectionPointPositionList.ContainsKey(CurrentConnectionPoint.Index(Me)) Then
                                                    Me.ListConnectionPointsByPosition(Me.ConnectionPointList)
                                                End If

                                                ' The extension happens only where at most two
                                                ' points meet; a junction with a third point is left
                                                ' as it is.
                                                If Me.ConnectionPointPositionList.Item(CurrentConnectionPoint.Index(Me)).Count <= 2 Then
                                                    CurrentConnectionPoint.MoveToPosition(Me, OverlappedConnectionPoint.DisplayedPosition(Me, False, True, 0))

                                                    'Delete the subconnection.
                                                    ParentConnection.DeleteObject(False)
                                                    Me.ConnectionList.Remove(ParentConnection)
                                                End If
                                            End If

                                        Else

                                            ' Non-collinear overlap, as in a T: ConnectionToCheck
                                            ' is split at the point, and the list fields
                                            ' themselves are handed to Split along with it.
                                            ConnectionToCheck.Split(Me, ConnectionPointToCheck, Me._ConnectionList, Me._ConnectionPointList, Me._ConnectionPointPositionList)

                                        End If
                                    Else
                                        ' A point that belongs to no connection splits the
                                        ' connection only when its topmost carrier is a graphical
                                        ' block; the split result then runs
                                        ' ProcessAssociatedElementsTransfer for that point.
                                        Dim ActualTopObject As VeltaNoGraphicalBlock = TryCast(ConnectionPointToCheck.TopMostConnectionPointCarrier, VeltaNoGraphicalBlock)

                                        If ActualTopObject IsNot Nothing Then
                                            Dim SplitResults As VeltaNoConnectionSplitResult = ConnectionToCheck.Split(Me, ConnectionPointToCheck, Me.ConnectionList, Me.ConnectionPointList, Me.ConnectionPointPositionList)
                                            SplitResults.ProcessAssociatedElementsTransfer(ConnectionPointToCheck)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The bound is read after each body run, so a list that shrank during it
                        ' still ends the loop.
                        ChildIndex += 1
                        If ChildIndex > Me.ConnectionList.Count - 1 Then Exit Do
                    Loop
                End If

                ParentIndex += 1
                If ParentIndex > Me.ConnectionPointList.Count - 1 Then Exit Do
            Loop

            'Connection points overlapping work block connections must be deleted.
            Me.DeleteConnectionsWithinWorkBlocks()

            'Refresh the lists.
            _ConnectionList = Me.ListAllConnections()
            _ConnectionPointList = Me.ListAllConnectionPoints()
            Me.ListConnectionPointsByPosition(Me.ConnectionPointList)

            'OPR possible positions
            Me.ListOPRPententialPositions()

            Me.ListOrientedConnectionsPententialPositions()

            ' Oriented connections are checked only after the candidate positions they depend on
            ' are rebuilt.
            Me.VerifyOrientedConnections()

        Catch ex As Exception

        End Try

        ' Exceptions inside the Try are swallowed, so the flag is cleared whenever that block is
        ' reached.
        Session.UpdateConnectionsInProgress = False

    End Sub

    ''' <summary>
    ''' Each sub cable indicator flags the connections under it, the dictionary returned by one
    ''' being passed into the next so the result accumulates. Connections under no indicator that
    ''' still carry wires then lose their UnderCableRepresentationBlock.
    ''' </summary>
    Public Overridable Sub UpdateCablingindicatorOverConnections()
        Dim ConnectionsUnderSubCableIndicator As VeltaNoDictionary = Nothing

        For Each SubCableIndicator As VeltaNoCableIndicator In Me.SubCableIndicators.List

            If ConnectionsUnderSubCableIndicator Is Nothing Then
                ConnectionsUnderSubCableIndicator = SubCableIndicator.FlagConnectionsUnderItself()
            Else
                ConnectionsUnderSubCableIndicator = SubCableIndicator.FlagConnectionsUnderItself(ConnectionsUnderSubCableIndicator)
            End If

        Next

        ' No indicators means every wired connection is treated as outside all indicators.
        If ConnectionsUnderSubCableIndicator Is Nothing Then ConnectionsUnderSubCableIndicator = New VeltaNoDictionary

        For Each OrphanConnection As VeltaNoConnection In Me.ConnectionList
            If Not ConnectionsUnderSubCableIndicator.ContainsKey(OrphanConnection.ID) Then
                If OrphanConnection.AssociatedWires(Nothing).Count > 0 Then
                    OrphanConnection.UnderCableRepresentationBlock = Nothing
                End If
            End If
        Next

    End Sub

    ''' <summary> Merge line up connections.</summary>  
    Private Sub MergeLinedUpConnections()
        ' Joins pairs of collinear connections that meet end to end with nothing else at the
        ' joint. A joint qualifies when exactly two connection points share the current
        ' connection's anchor position; the other connection there is merged in when
        ' ShareOrientationWith says both run the same way.
        If VeltaNoConnection.ConnectionThumbnailInsertionInProgress Then Exit Sub

        _ConnectionList = Me.ListAllConnections()
        If ConnectionList.Count = 0 Then Exit Sub
        ' Library contents are never merged.
        If Me.IsInLibrary Then Exit Sub


        _ConnectionPointList = Me.ListAllConnectionPoints()
        Me.ListConnectionPointsByPosition(Me.ConnectionPointList)


        'Merge line up connections.
        Dim ConnectionIndex As Integer = 0

        Do
            Dim CurrentConnection As VeltaNoConnection = Me.ConnectionList(ConnectionIndex)
            ' Invalid or anchorless connections are skipped but still advance the walk.
            If CurrentConnection.IsValid AndAlso CurrentConnection.Position IsNot Nothing Then

                ' The index key is the anchor's position index relative to the top-level object,
                ' the same frame used to build the position list.
                Dim CurrentUniqueConnectionPointsHork As VeltaNoDictionary = Me.ConnectionPointPositionList.Item(CurrentConnection.Position.Index(Me.TopLevelParentGraphicalObject))
                ' Exactly two points means a plain joint; three or more is a junction and stays
                ' split.
                If CurrentUniqueConnectionPointsHork.Count = 2 Then
                    For Each SubConnectionPoint As VeltaNoConnectionPoint In CurrentUniqueConnectionPointsHork.List
                        If SubConnectionPoint.IsValid AndAlso SubConnectionPoint.ParentConnectionObject IsNot Nothing _
                        AndAlso SubConnectionPoint.ParentConnectionObject IsNot CurrentConnection Then

                            'The connection is mergeable if it is lined up with the current.

                            If SubConnectionPoint.ParentConnectionObject.ShareOrientationWith(Me.TopLevelParentGraphicalObject, CurrentConnection) Then

                                Dim ConnectionToBeDeleted As VeltaNoConnection = SubConnectionPoint.ParentConnectionObject

                                ' Only a successful merge removes the absorbed connection from the
                                ' list; CurrentConnection itself is never removed here.
                                If CurrentConnection.TryMergeWith(Me.TopLevelParentGraphicalObject, ConnectionToBeDeleted) Then
                                    Me.ConnectionList.Remove(ConnectionToBeDeleted)
                                End If


                            End If
                        End If
                    Next
                End If
            End If

            ' The next index is found from CurrentConnection's current place, so removals before
            ' it do not make the loop skip or repeat entries.
            ConnectionIndex = Me.ConnectionList.IndexOf(CurrentConnection) + 1

            If ConnectionIndex > Me.ConnectionList.Count - 1 Then Exit Do
        Loop

        ' The thumbnail-insertion flag that blocks merging is cleared only after a complete pass.
        VeltaNoConnection.ConnectionThumbnailInsertionInProgress = False

    End Sub

    ''' <summary> Delete all zero length connections.</summary>  
    ''' <date> 11 MAY 2011 </date>
    Private Sub DeleteZeroLengthConnections()
        ' A connection whose Point1 has an empty stored position is treated as zero length and
        ' deleted without confirmation. Candidates are collected first and deleted afterwards, so
        ' ConnectionList is not modified while it is enumerated; it is not updated here either,
        ' and MergeLinedUpConnections rebuilds it next.
        Try
            Dim ToDeleteList As New VeltaNoDictionary

            For Each Connection As VeltaNoConnection In Me.ConnectionList
                If Connection.Point1.StoredPosition.IsEmpty Then
                    ToDeleteList.Add(Connection)
                End If
            Next

            For Each ConnectionObject As VeltaNoConnection In ToDeleteList.List
                ConnectionObject.DeleteObject(True, False)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary> Delete all connection within work blocks.</summary>  
    ''' <date> 04 JUN 2012 </date>
    Private Sub DeleteConnectionsWithinWorkBlocks()

        ' Removes connections that run from a work-block terminal into that same block: for each
        ' end, the opposite end's displayed position is hit-tested against each work block owning
        ' a point at that end, and the connection is deleted when the block does not allow
        ' internal connections.
        _ConnectionList = Me.ListAllConnections()
        If ConnectionList.Count = 0 Then Exit Sub
        If Me.IsInLibrary Then Exit Sub

        _ConnectionPointList = Me.ListAllConnectionPoints()
        Me.ListConnectionPointsByPosition(Me.ConnectionPointList)

        Dim Context As New VeltaNoDictionary
        Context.Add(Me)

        Dim ConnectionIndex As Integer = 0


        ' Reusing IndexOf keeps the walk going after deletions: a removed CurrentConnection is no
        ' longer found, IndexOf gives -1 and the scan restarts from the first connection.
        Do
            Dim CurrentConnection As VeltaNoConnection = Me.ConnectionList(ConnectionIndex)

            For Each ConnectionPoint As VeltaNoConnectionPoint In CurrentConnection.ConnectionPoints.List

                Dim OtherPoint As VeltaNoConnectionPoint = CurrentConnection.GetOtherConnectionPoint(ConnectionPoint)

                If OtherPoint IsNot Nothing Then
                    Dim IntersectionPointCoordinates As Point = OtherPoint.DisplayedPosition(Me, False, True, 0)

                    ' Points sharing this end's position are found through the position index.
                    For Each MatchingConnectionPoint As VeltaNoConnectionPoint In Me.ConnectionPointPositionList.Item(ConnectionPoint.Index(Me)).List
                        If MatchingConnectionPoint.ParentWorkBlock IsNot Nothing Then
                            Dim SubContext As New VeltaNoDictionary(Context)
                            SubContext.Add(MatchingConnectionPoint.ParentWorkBlock)

                            ' The block is hit-tested in the context [this object, block], so
                            ' positions are compared in this object's frame.
                            If MatchingConnectionPoint.ParentWorkBlock.HitTest(SubContext, IntersectionPointCoordinates) IsNot Nothing Then
                                If MatchingConnectionPoint.ParentWorkBlock.AllowsInternalConnections(CurrentConnection) = False Then
                                    'Delete the connection.
                                    Me.ConnectionList.Remove(CurrentConnection)
                                    CurrentConnection.DeleteObject(False)

                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ConnectionIndex = Me.ConnectionList.IndexOf(CurrentConnection) + 1

            If ConnectionIndex > Me.ConnectionList.Count - 1 Then Exit Do
        Loop

    End Sub

    ''' <summary> List and return the current connections.</summary>  
    ''' <date>17/01/2007 22:28:17</date>
    Public Overridable Function ListAllConnections(Optional ByVal CurrentList As List(Of VeltaNoConnection) = Nothing) As List(Of VeltaNoConnection)
        ' Walks child groupings first, recursively, then adds this object's own connections, so
        ' nested connections come before direct ones. Any exception ends the walk and returns what
        ' was gathered so far.
        If CurrentList Is Nothing Then CurrentList = New List(Of VeltaNoConnection)

        Try
            'Get the children grouping, not the block children.
            For Each GroupingObject As VeltaNoGraphicalGrouping In Me.ChildrenGraphicalGrouping.List
                'List all subconnections of its children's groupings.
                CurrentList = GroupingObject.ListAllConnections(CurrentList)
            Next

            'Add potential connection of the topmost grouping.
            For Each ConnectionObject As VeltaNoConnection In Me.ChildrenConnections.List
                CurrentList.Add(ConnectionObject)
            Next
        Catch ex As Exception

        End Try

        Return CurrentList
    End Function

    ''' <summary> List and return the current connection points in other words not those linked to a connection point work block.</summary>  
    ''' <date>17/01/2007 22:28:17</date>
    Public Overridable Function ListAllConnectionPoints(Optional ByVal CurrentList As List(Of VeltaNoConnectionPoint) = Nothing) As List(Of VeltaNoConnectionPoint)
        ' Appends connection points in a fixed order: those of direct connections, work blocks,
        ' child groupings (recursively), OPRs and connection-point blocks. Each call receives the
        ' growing list and returns it for the next.
        If CurrentList Is Nothing Then CurrentList = New List(Of VeltaNoConnectionPoint)

        For Each ConnectionObject As VeltaNoConnection In Me.ChildrenConnections.List
            CurrentList = ConnectionObject.ListAllConnectionPoints(CurrentList)
        Next

        For Each WorkBlock As VeltaNoWorkBlock In Me.ChildrenWorkBlocks.List
            CurrentList = WorkBlock.ListAllConnectionPoints(CurrentList)
        Next


        'Get the children grouping, not the block children.
        For Each GroupingObject As VeltaNoGraphicalGrouping In Me.ChildrenGraphicalGrouping.List
            'List all subconnections of its children's groupings.
            CurrentList = GroupingObject.ListAllConnectionPoints(CurrentList)
        Next

        For Each OPRObject As VeltaNoOPR In Me.ChildrenOPRs.List
            CurrentList = OPRObject.ListAllConnectionPoints(CurrentList)
        Next

        For Each ConnectionPointBlock As VeltaNoConnectionPointBlock In Me.ChildrenConnectionPointBlocks.List
            CurrentList = ConnectionPointBlock.ListAllConnectionPoints(CurrentList)
        Next

        Return CurrentList

    End Function
    ''' <summary> List and sort connection points by positions.</summary>        
    ''' <date>23/05/2007</date>
    Public Sub ListConnectionPointsByPosition(ByVal ConnectionPointList As List(Of VeltaNoConnectionPoint))
        ' Rebuilds the position index from scratch for the given points, skipping invalid ones,
        ' with positions taken relative to the top-level graphical object. Any failure leaves an
        ' empty index rather than a partial one.
        _ConnectionPointPositionList = New VeltaNoConnectionPointsByPositions

        Try
            Dim AlreadyListedPositions As New List(Of String)

            For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPointList
                If ConnectionPoint.IsValid Then
                    _ConnectionPointPositionList.Add(ConnectionPoint, Me.TopLevelParentGraphicalObject)
                End If
            Next
        Catch ex As Exception
            _ConnectionPointPositionList = New VeltaNoConnectionPointsByPositions
        End Try

    End Sub

    ''' <summary> Clone a given connection into the object.</summary>  
    ''' <remarks></remarks>
    Public Function CloneConnection(ByVal SourceConnection As VeltaNoConnection) As VeltaNoConnection
        ' Clones one connection with the clipboard's copy cloning, after registering the source
        ' among the clipboard's internally copied objects, and attaches the first clone as a
        ' child. Nothing is returned when cloning yields no object.
        Dim ConnectionList As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        ConnectionList.Add(SourceConnection)

        Session.ClipBoard.InternallyCopiedObjets.Add(SourceConnection)

        Dim ClonedObjects As List(Of VeltaNoObject) = VeltaNoClipBoard.CloneObjectsStructure(Me, _
                        ConnectionList, VeltaNoClipBoard.CloningPurpose.ForCopy, Nothing)

        If ClonedObjects.Count = 0 Then Return Nothing

        Dim ClonedConnection As VeltaNoConnection = CType(ClonedObjects(0), VeltaNoConnection)

        Me.AddClonedObjectAsChild(ClonedConnection)

        Return ClonedConnection

    End Function

#End Region

#Region "Oriented Connections"

    Private Sub VerifyOrientedConnections()

        ' Walks backwards so that, if Verify removes an oriented connection from the children
        ' cache, the entries not yet visited keep their indexes.
        For Counter As Integer = Me.ChildrenOrientedConnections.Count - 1 To 0 Step -1
            Dim CurrentOrientedConnection As VeltaNoOrientedConnection = Me.ChildrenOrientedConnections.List(Counter)
            CurrentOrientedConnection.Verify()
        Next
    End Sub

    ''' <summary>
    ''' Finds the first oriented connection whose position index relative to this object equals the
    ''' given string; Nothing when none matches.
    ''' </summary>
    Public Function GetOrientedConnectionByIndex(ByVal Index As String) As VeltaNoOrientedConnection
        For Each OrientedConnection As VeltaNoOrientedConnection In Me.ChildrenOrientedConnections.List
            If OrientedConnection.Index(Me) = Index Then Return OrientedConnection
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates or updates the oriented connection at a junction. The junction is identified by the
    ''' position index of its first overlapping connection point, so a second call for the same
    ''' junction updates the orientation instead of adding another object.
    ''' </summary>
    Public Sub SetOrientedConnection(ByVal OrientableConnectionPoints As VeltaNoOrientableConnectionPoints, _
                                           ByVal Orientation As Integer)


        Dim CurrentOrientedConnection As VeltaNoOrientedConnection = Me.GetOrientedConnectionByIndex(OrientableConnectionPoints.OverlappingConnectionPoints(0).Index(Me))

        If CurrentOrientedConnection Is Nothing Then
            CurrentOrientedConnection = New VeltaNoOrientedConnection(Me, OrientableConnectionPoints, Orientation)
        Else
            CurrentOrientedConnection.UpdateOrientation(Orientation)
        End If

    End Sub

#End Region

#Region "Connection Harness"

    ''' <summary>
    ''' Draws only the inner sleeving, each connection in its own natural graphical context rather
    ''' than one rooted at this object.
    ''' </summary>
    Private Sub DrawHarnessBranchSleevingForConnections(ByVal GraphicalDisplayGraphics As Graphics, _
                                          ByVal ZoomRatio As Single, _
                                          ByVal ShowGrid As Boolean, _
                                          ByVal BackColor As Color, _
                                          Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                          Optional ByVal ConsiderScale As Boolean = True, _
              Optional ByVal MarginOffSet As Point = Nothing)

        For Each Connection As VeltaNoConnection In Me.ConnectionList
            Dim ConnectionGraphicalContext As VeltaNoDictionary = Connection.GetNaturalGraphicalContext
            Connection.DrawInnerHarnessBranchSleeving(ConnectionGraphicalContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, Nothing, MarginOffSet)
        Next

    End Sub

    ''' <summary>
    ''' Draws each connection's harness accessory blocks in that connection's natural graphical
    ''' context; Draw calls this only on the top-level element.
    ''' </summary>
    Private Sub DrawConnectionHarnessAccessoryBlocks(ByVal GraphicalDisplayGraphics As Graphics, _
                                          ByVal ZoomRatio As Single, _
                                          ByVal ShowGrid As Boolean, _
                                          ByVal BackColor As Color, _
                                          Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                          Optional ByVal ConsiderScale As Boolean = True, _
              Optional ByVal MarginOffSet As Point = Nothing)

        For Each Connection As VeltaNoConnection In Me.ConnectionList
            Dim ConnectionGraphicalContext As VeltaNoDictionary = Connection.GetNaturalGraphicalContext
            Connection.DrawHarnessAccessoryBlocks(ConnectionGraphicalContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, False, 1, Nothing, MarginOffSet)
        Next

    End Sub

#End Region

#Region "Connection dots"
    ''' <summary>
    ''' Draws one dot per position where more than two points of non-harness-branch connections
    ''' meet, such as a T after a split, which leaves three ends at one spot. A plain corner with
    ''' two ends gets no dot, and points owned by blocks or by harness branch connections do not
    ''' count.
    ''' </summary>
    Private Sub DrawConnectionDots(ByVal GraphicalDisplayGraphics As Graphics, _
                                           ByVal ZoomRatio As Single, _
                                           ByVal ShowGrid As Boolean, _
                                           ByVal BackColor As Color, _
                                          Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                          Optional ByVal ConsiderScale As Boolean = True, _
                                          Optional ByVal MarginOffSet As Point = Nothing)
        Dim GP As New GraphicsPath

        For Each ConnectionList As VeltaNoDictionary In Me.ConnectionPointPositionList.List
            ' Positions with a single point are skipped before any filtering.
            If ConnectionList.Count > 1 Then
                Dim DisplayedConnectionPointList As New List(Of VeltaNoConnectionPoint)
                For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionList.List
                    Dim ParentConnection As VeltaNoConnection = TryCast(ConnectionPoint.Parent, VeltaNoConnection)
                    If ParentConnection IsNot Nothing Then
                        ' A connection without a net branch class counts; one whose class is a
                        ' 'Harness branch' subclass does not.
                        If ParentConnection.NetBranchClass Is Nothing OrElse Not ParentConnection.NetBranchClass.IsSubClassOf("Harness branch", True) Then
                            DisplayedConnectionPointList.Add(ConnectionPoint)
                        End If
                    End If
                Next

                ' The dot is drawn once per position, from the first qualifying point.
                If DisplayedConnectionPointList.Count > 2 Then
                    DisplayedConnectionPointList(0).DrawDot(Me, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, MarginOffSet)
                End If

            End If
        Next
        GP.Dispose()
    End Sub

    ''' <summary> Returns the export dots to be printed by the PDF branch of VeltaNo.</summary>  
    ''' <date> 16 SEP 2011 </date>
    Private Function GetExportedConnectionDots(ByVal GraphicalContext As VeltaNoDictionary, _
                                               ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject)) As List(Of VeltaNoExportedObject)
        ' Export counterpart of the connection dots: only the top-level object exports them, and
        ' harness branch connections are not filtered out here, unlike the on-screen dots.
        If Not Me.TopLevelParentGraphicalObject Is Me Then Return AlreadyExportedObjects

        Dim GP As New GraphicsPath


        For Each ConnectionList As VeltaNoDictionary In Me.ConnectionPointPositionList.List
            If ConnectionList.Count > 1 Then
                Dim DisplayedConnectionPointList As New List(Of VeltaNoConnectionPoint)

                For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionList.List
                    Dim ParentConnection As VeltaNoConnection = TryCast(ConnectionPoint.Parent, VeltaNoConnection)
                    If ParentConnection IsNot Nothing Then DisplayedConnectionPointList.Add(ConnectionPoint)
                Next

                If DisplayedConnectionPointList.Count > 2 Then
                    AlreadyExportedObjects = DisplayedConnectionPointList(0).DrawExportDot(Me, AlreadyExportedObjects)
                End If

            End If
        Next

        Return AlreadyExportedObjects
    End Function

#End Region

#Region "Connection Point Positions"

    ''' <summary>
    ''' Maps each distinct position index to the displayed position of the first valid point found
    ''' there; later points at an index already listed are ignored, and the SortedList keeps the
    ''' keys ordered.
    ''' </summary>
    Public Function GetSortedConnectionPointPositions() As SortedList(Of String, Point)
        Dim ReturnedList As New SortedList(Of String, Point)

        For Each ConnectionPoint As VeltaNoConnectionPoint In Me.ConnectionPointList
            If ConnectionPoint.IsValid Then
                If Not ReturnedList.ContainsKey(ConnectionPoint.Index(Me)) Then
                    ReturnedList.Add(ConnectionPoint.Index(Me), ConnectionPoint.DisplayedPosition(Me, False, True, 0))
                End If
            End If
        Next

        Return ReturnedList
    End Function

#End Region

#Region "Highlander Association"

    ''' <summary>
    ''' When called without a map, starts a new one and stores it as _AssociationBlockList, then
    ''' lets each child graphical object add to it recursively. This implementation adds no entry
    ''' for the object itself.
    ''' </summary>
    Public Overridable Function ListAllAssociationBlocks(Optional ByVal CurrentList As Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock)) = Nothing) As Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock))
        If CurrentList Is Nothing Then
            CurrentList = New Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock))
            _AssociationBlockList = CurrentList
        End If

        'Get the children grouping, not the block children.
        For Each GraphicalObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            'List all subconnections of its children's groupings.
            CurrentList = GraphicalObject.ListAllAssociationBlocks(CurrentList)
        Next

        Return CurrentList
    End Function

    ''' <summary>
    ''' Compares the association map before and after the latest edits. The old map must be taken
    ''' first, because ListAllAssociationBlocks replaces _AssociationBlockList when it builds the
    ''' new one; each current association block then updates itself from both maps, and the new map
    ''' is kept.
    ''' </summary>
    Public Sub UpdateAssociationBlocks()
        Dim SaveAssociationBlocks As Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock)) = Me.AssociationBlockList
        ' The session's block-being-inserted marker is cleared before the associations are
        ' rebuilt.
        Session.AssociationBlockBeingInserted = Nothing

        Dim ActualAssociationBlocks As Dictionary(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock)) = Me.ListAllAssociationBlocks

        For Each KeyValuePair As KeyValuePair(Of VeltaNoAssociationBlock, List(Of VeltaNoWorkBlock)) In ActualAssociationBlocks
            Dim AssociationBlock As VeltaNoAssociationBlock = KeyValuePair.Key
            AssociationBlock.UpdateAssociations(SaveAssociationBlocks, ActualAssociationBlocks)
        Next


        _AssociationBlockList = ActualAssociationBlocks
    End Sub

#End Region

#Region "Update users functions"
    ''' <summary>
    ''' Post-edit entry point that acts only on an object with no graphical parent. Connections are
    ''' normalised first; the cable-indicator update that follows reads the connection list
    ''' UpdateConnections refreshes.
    ''' </summary>
    Public Sub AfterUserFunctionUpdates()


        If Me.ParentGraphicalElement IsNot Nothing Then Exit Sub

        Me.UpdateConnections()
        Me.UpdateAssociationBlocks()
        UpdateCablingindicatorOverConnections()

    End Sub

#End Region

#Region "Save-Load"
    ''' <summary> Create a snapshot of the object for filing purposes.</summary>  
    ''' <remarks>Assumes seperatechar in open state.</remarks>
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, _
                        Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot

        ' The Closed flag is appended after everything the base writes, as a string for save or
        ' copy snapshots and as a Boolean otherwise; ReadObjectSnapShot reads it back from the
        ' same place.
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)

        If ForSaveOrCopy Then
            ObjectSnapShot.Add(_Closed.ToString())
        Else
            ObjectSnapShot.Add(_Closed)
        End If

        Return ObjectSnapShot
    End Function

    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, _
                                   ByVal VeltaNoMagic As Boolean, _
                                   Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot

        Dim ReturnedObjectSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        ' Read after the base has consumed its items, matching the write order; CBool accepts both
        ' the Boolean and the 'True' or 'False' string forms.
        _Closed = CBool(ObjectSnapShot.ReadItem)

        Return ReturnedObjectSnapShot

    End Function

    Public Overrides Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        If Not MyBase.ReadBasicValuesFromObject(SourceObject) Then Return False

        ' A source that is not a graphical object makes CType throw an InvalidCastException.
        Dim CastedObject As VeltaNoGraphicalObject = CType(SourceObject, VeltaNoGraphicalObject)

        _Closed = CastedObject._Closed

        Return True
    End Function

#End Region

#Region "Pasting"

    ''' <summary>
    ''' Graphical objects may be pasted into library folders, thumbnail-size folders, graphical
    ''' blocks and groupings; for any other target the base decides.
    ''' </summary>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        If TypeOf ObjectToPasteOn Is VeltaNoLibraryFolder Then Return AllowAsChildStatuses.Allow
        If TypeOf ObjectToPasteOn Is VeltaNoLibraryThumnailSizeFolder Then Return AllowAsChildStatuses.Allow
        If TypeOf ObjectToPasteOn Is VeltaNoGraphicalBlock Then Return AllowAsChildStatuses.Allow
        If TypeOf ObjectToPasteOn Is VeltaNoGraphicalGrouping Then Return AllowAsChildStatuses.Allow

        Return MyBase.CanPasteOn(ObjectToPasteOn)

    End Function
#End Region

#Region "Querys"
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Dim ChildrenList As List(Of VeltaNoObject) = New List(Of VeltaNoObject)

        ' Query names are matched exactly and case-sensitively; GETSHEETNUMBER, GETROWNUMBER and
        ' GETCOLUMNNUMBER are aliases of SHEET, ROW and COLUMN. Unknown names go to the base.
        Select Case BaseQuery
            Case Is = "GETPOSITION"
                QueryResult.ResultList = Me.GetPosition()
            Case Is = "SHEET", Is = "GetSheetNumber".ToUpper
                QueryResult.Item(True) = Me.GetSheetNumber(QueryParameters)
            Case Is = "ROW", Is = "GetRowNumber".ToUpper
                QueryResult.Item(True) = Me.GetRowNumber(QueryParameters)
            Case Is = "COLUMN", Is = "GetColumnNumber".ToUpper
                QueryResult.Item(True) = Me.GetColumnNumber(QueryParameters)

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        End Select

        Return QueryResult
    End Function


    ''' <summary>
    ''' Returns a list with the anchor point as its only entry, or an empty list when there is none.
    ''' </summary>
    Public Function GetPosition() As List(Of VeltaNoObject)
        Dim ChildList As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        If Me.Position IsNot Nothing Then
            ChildList.Add(Me.Position)
        End If

        Return ChildList
    End Function

#End Region

#Region "Property Definitions"

    ''' <summary>
    ''' After the base resets property values, the anchor is moved back to (0,0).
    ''' </summary>
    Public Overrides Sub ResetPropertyValues(ByVal ForSaveAs As Boolean)
        MyBase.ResetPropertyValues(ForSaveAs)
        Me.StoredPosition = New Point(0, 0)

    End Sub

#End Region


    ''' <summary>
    ''' Calls the base deletion directly, bypassing this class's library confirmation prompt, with
    ''' refresh off and the confirmation flag on.
    ''' </summary>
    Public Sub DeleteObjectAfterError()
        MyBase.DeleteObject(False, True, False, False)
    End Sub

#Region "OPR"
    ''' <summary>
    ''' Finds positions where an OPR may sit. A position qualifies when exactly one orthogonal
    ''' connection ends there, or when an OPR point is met before any work-block point; the first
    ''' OPR or work-block point ends the scan. So a free wire end qualifies, a corner of two
    ''' orthogonal wires does not, and a wire end on a block terminal is excluded unless an OPR
    ''' point comes before the block's point.
    ''' </summary>
    Private Sub ListOPRPententialPositions()

        _OPRPotentialPositions.Clear()

        For Each UniqueConnectionPointList As VeltaNoDictionary In Me.ConnectionPointPositionList.List
            'A point is a potential OPR position if overlapped by a single  connection segment
            Dim ConnectionCounter As Integer = 0
            Dim CurrentConnectionPoint As VeltaNoConnectionPoint = Nothing

            For Each ConnectionPointToCheck As VeltaNoConnectionPoint In UniqueConnectionPointList.List
                Select Case True
                    ' A connection end counts only when its connection is orthogonal; a
                    ' non-orthogonal one is ignored.
                    Case ConnectionPointToCheck.ParentConnectionObject IsNot Nothing
                        'look for a connection
                        If ConnectionPointToCheck.ParentConnectionObject.IsOrthogonal Then
                            ConnectionCounter += 1
                            CurrentConnectionPoint = ConnectionPointToCheck
                        End If
                    ' An OPR point makes the position a candidate at once, with that OPR point as
                    ' the one recorded.
                    Case ConnectionPointToCheck.ParentOPR IsNot Nothing
                        ConnectionCounter = 1
                        CurrentConnectionPoint = ConnectionPointToCheck
                        Exit For
                    ' A work-block point rules the position out.
                    Case ConnectionPointToCheck.ParentWorkBlock IsNot Nothing
                        ConnectionCounter = 0
                        Exit For
                End Select
            Next

            If ConnectionCounter = 1 Then
                _OPRPotentialPositions.Add(CurrentConnectionPoint)
            End If
        Next
    End Sub
#End Region

#Region "Connection Positions"
    ''' <summary>
    ''' Finds junctions where more than two orthogonal connections meet and nothing else: a position
    ''' with any OPR or work-block point is dropped, while non-orthogonal connection points are
    ''' ignored without disqualifying it. Each junction found is wrapped in a
    ''' VeltaNoOrientableConnectionPoints.
    ''' </summary>
    Private Sub ListOrientedConnectionsPententialPositions()

        Dim TopLevelParentGraphicalElement As VeltaNoGraphicalElement = Me.TopLevelParentGraphicalElement

        _OrientedConnectionsPotentialPositions.Clear()

        For Each UniqueConnectionPointList As VeltaNoDictionary In Me.ConnectionPointPositionList.List
            ' Fewer than three points cannot form such a junction, so those positions are skipped
            ' early.
            If UniqueConnectionPointList.Count > 2 Then
                Dim OrientableConnectionPoint As New List(Of VeltaNoConnectionPoint)
                Dim CurrentConnectionPoint As VeltaNoConnectionPoint = Nothing

                For Each ConnectionPointToCheck As VeltaNoConnectionPoint In UniqueConnectionPointList.List
                    Select Case True
                        Case ConnectionPointToCheck.ParentConnectionObject IsNot Nothing
                            'look for a connection
                            If ConnectionPointToCheck.ParentConnectionObject.IsOrthogonal Then
                                OrientableConnectionPoint.Add(ConnectionPointToCheck)
                            End If
                        Case ConnectionPointToCheck.ParentOPR IsNot Nothing
                            OrientableConnectionPoint.Clear()
                            Exit For
                        Case ConnectionPointToCheck.ParentWorkBlock IsNot Nothing
                            OrientableConnectionPoint.Clear()
                            Exit For
                    End Select
                Next

                ' At least three orthogonal connection ends must remain after filtering.
                If OrientableConnectionPoint.Count > 2 Then
                    Dim PotentialConnectionCounter As New VeltaNoOrientableConnectionPoints(OrientableConnectionPoint)
                    _OrientedConnectionsPotentialPositions.Add(PotentialConnectionCounter)

                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the junction containing the given point, matched by reference, or Nothing.
    ''' </summary>
    Public Function GetOrientableConnectionPointsOnPosition(ByVal ConnectionPointClosestToMouseCursor As VeltaNoConnectionPoint) As VeltaNoOrientableConnectionPoints
        For Each OrientableConnectionPoint As VeltaNoOrientableConnectionPoints In Me.OrientedConnectionsPotentialPositions
            For Each ConnectionPoint As VeltaNoConnectionPoint In OrientableConnectionPoint.OverlappingConnectionPoints
                If ConnectionPoint Is ConnectionPointClosestToMouseCursor Then
                    Return OrientableConnectionPoint
                End If
            Next
        Next

        Return Nothing

    End Function

#End Region

#Region "Cashes"

    ''' <summary>
    ''' If the base put a different object in place of ObjectToUpdate, displayed positions keyed by
    ''' element references may still refer to the old one, so the whole displayed-position cache is
    ''' dropped.
    ''' </summary>
    Public Overrides Function UpdateObjectInChildrenCashes(ObjectToUpdate As VeltaNoObject) As VeltaNoObject

        Dim TopObject As VeltaNoObject = MyBase.UpdateObjectInChildrenCashes(ObjectToUpdate)

        If TopObject Is ObjectToUpdate Then Return TopObject

        _CashedDisplayedPositions.Clear()

        Return TopObject

    End Function

#End Region

#Region "Graphical Update Call"

    Public Sub MustCallAfterUserFunctionUpdates()

        ' Queues this object once, by ID, among the session's top graphical objects to update.
        If Not Session.TopGraphicalObjectsToUpdate.ContainsKey(Me.ID) Then Session.TopGraphicalObjectsToUpdate.Add(Me)

    End Sub

#End Region

#Region "Print"

    ''' <summary> Print to a graphical context.</summary>
    Public Overridable Sub Print(ByVal PrinterGraphics As Graphics, _
                                 ByVal PrintableArea As RectangleF, _
                                 ByVal PageBounds As Rectangle)
    End Sub

#End Region

    ''' <summary>
    ''' Deleting a library member with confirmation asks the user first, unless the deletion comes
    ''' from a cut; any answer other than YES, compared after trimming and upper-casing, cancels.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        If Me.IsInLibrary Then
            If ConfirmationMessage AndAlso Not DeleteFromCutOperation Then
                Session.Prompts.Variables.Clear()

                Session.Prompts.Variables.Add("ObjectName", Me.DisplayedLabel())
                If Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoGraphicalObject_DeleteObject")).Trim.ToUpper <> "YES" Then Exit Sub

            End If
        End If

        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
    End Sub

    ''' <summary> Called just before inserting the thumbnail into a block.</summary>  
    ''' <date> 20 MAY 2009 </date>
    ''' <remarks>This can be used to set properties from the host object. </remarks>
    Public Overridable Function ImplementOnGraphicalObject(ByVal GraphicalObjectToImplementInto As VeltaNoGraphicalObject, ByVal CurrentPosition As Point) As List(Of VeltaNoObject)
        ' Returns Nothing here; overrides may return the objects they create in the host.
        Return Nothing
    End Function


    ''' <summary>
    ''' Euclidean distance rounded to a whole number by CInt but returned as Double: (0,0) to (3,4)
    ''' gives 5, and (0,0) to (1,1) gives 1 rather than 1.414.
    ''' </summary>
    Public Shared Function GetDistanceBetweenPoints(ByVal Point1 As Point, _
                                                    ByVal Point2 As Point) As Double
        Dim x = (Point2.X - Point1.X) ^ 2
        Dim y = (Point2.Y - Point1.Y) ^ 2
        Return CInt(Math.Sqrt(x + y))
    End Function

    ''' <summary> Check if a given point is closed on the path of the poly line.</summary>  
    ''' <date> 27 OCT 2008 </date>
    ''' <remarks></remarks>
    Public Shared Function DistanceToSegment(ByVal SourcePoint As Point, ByVal LinePoint1 As Point, ByVal LinePoint2 As Point) As Single

        ' Returns the distance from the point to the infinite line through the two points, since
        ' the projection factor u is not limited to 0..1; when both points coincide it is the
        ' distance to that point. For the line (0,0)-(10,0) and point (20,5), u = 2, the foot is
        ' (20,0) and the result is 5.
        Dim px As Single = SourcePoint.X
        Dim py As Single = SourcePoint.Y

        Dim x1 As Single = LinePoint1.X
        Dim y1 As Single = LinePoint1.Y

        Dim x2 As Single = LinePoint2.X
        Dim y2 As Single = LinePoint2.Y


        Dim x3 As Single
        Dim y3 As Single

        Dim x As Single
        Dim y As Single, u As Single

        x = x2 - x1
        y = y2 - y1

        If x = 0 And y = 0 Then
            x = px - x1
            y = py - y1

            x3 = x1
            y3 = y1

            Return Math.Sqrt(x ^ 2 + y ^ 2)
        End If


        u = ((px - x1) * x + (py - y1) * y) / (x * x + y * y)

        x3 = x1 + u * x
        y3 = y1 + u * y

        x = px - x3
        y = py - y3

        Return Math.Sqrt(x ^ 2 + y ^ 2)
    End Function


    ''' <summary> Returns the rotated version of a point.</summary>  
    ''' <date>06/05/2006 16:13:48</date>
    ''' <remarks></remarks>
    Public Shared Function GetRotatedPoint(ByVal SourcePoint As Point, _
                                           ByVal SourceAngle As Single) As Point

        ' Rotates about the origin by an angle in degrees with the standard formula; CInt rounding
        ' absorbs floating residue, so (10,0) rotated by 90 gives exactly (0,10).
        Dim pi As Double = SourceAngle * Math.PI / 180
        Dim cosPI As Double = Math.Cos(pi)
        Dim sinPI As Double = Math.Sin(pi)
        Return New Point(CInt(SourcePoint.X * cosPI - SourcePoint.Y * sinPI), _
            CInt(SourcePoint.X * sinPI + SourcePoint.Y * cosPI))

    End Function

    ''' <summary> Returns true if the construction point can be deleted.</summary>  
    ''' <date>10/11/2006 4:33:38 PM</date>
    ''' <remarks></remarks>
    Public Overridable Function CanDeleteConstructionPoint(ByVal ChildConstructionPoint As VeltaNoConstructionPoint) As Boolean

        ' The anchor point can never be deleted; any other construction point can.
        If ChildConstructionPoint Is Me.Position Then Return False
        Return True

    End Function

    ''' <summary>
    ''' CInt rounds halves to even, so (2.5, 3.5) becomes (2, 4).
    ''' </summary>
    Public Shared Function RoundPointFToPoint(ByVal SourcePointF As PointF) As Point

        Return New Point(CInt(SourcePointF.X), CInt(SourcePointF.Y))

    End Function

    ''' <summary>
    ''' Non-printable objects export only what the base produced; otherwise each displayed child
    ''' exports in the context extended by that child, and the connection dots come last.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)

        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)
        If Not Me.Printable Then Return AlreadyExportedObjects

        For Each ChildGraphicalObject As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
            If ChildGraphicalObject.Displayed Then
                Dim SubChildGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                SubChildGraphicalContext.Add(ChildGraphicalObject)
                AlreadyExportedObjects = ChildGraphicalObject.GetExportedObjects(SubChildGraphicalContext, AlreadyExportedObjects)
            End If

        Next

        AlreadyExportedObjects = GetExportedConnectionDots(GraphicalContext, AlreadyExportedObjects)

        Return AlreadyExportedObjects
    End Function


    ''' <summary>
    ''' Searches depth-first for SubElement and returns the chain from this object down to it, the
    ''' shape GetContextPosition expects. Each level inserts itself at the front while unwinding, so
    ''' for A containing B containing C the call on C gives [C], B makes [B, C] and A makes [A, B,
    ''' C]. Nothing means the element is not in this subtree.
    ''' </summary>
    Public Overridable Function GetGraphicalContextForSubElement(ByVal SubElement As VeltaNoGraphicalObject) As VeltaNoDictionary

        Dim GraphicalContext As VeltaNoDictionary = Nothing

        If Me Is SubElement Then
            GraphicalContext = New VeltaNoDictionary
            GraphicalContext.Add(Me)
            Return GraphicalContext
        End If


        For Each ChildGraphicalObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            GraphicalContext = ChildGraphicalObject.GetGraphicalContextForSubElement(SubElement)
            If GraphicalContext IsNot Nothing Then
                GraphicalContext.Insert(0, Me)
                Return GraphicalContext
            End If
        Next

        Return Nothing
    End Function

    Public Overridable Sub NormaliseCoordinates()


    End Sub

    ''' <summary>
    ''' Builds points on a circle of the given radius in 5-degree steps from StartAnge, stopping
    ''' before StartAnge + SwapAngle; the first point is always added. Radius 10, start 0 and sweep
    ''' 20 give angles 0, 5, 10 and 15. A sweep of 360 stays 360 and yields 72 points, while 720 is
    ''' reduced to 0 and yields one point.
    ''' </summary>
    Public Shared Function GetArcPolyline(ByVal Radius As Integer, ByVal StartAnge As Single, ByVal SwapAngle As Single) As List(Of Point)
        Dim PointList As New List(Of Point)

        ' A non-positive radius yields an empty list.
        If Radius <= 0 Then Return PointList

        'Resets the angles exceeding 360.
        If StartAnge > 360 Then StartAnge = StartAnge Mod 360
        If SwapAngle > 360 Then SwapAngle = SwapAngle Mod 360

        Dim AngleCounter As Single = StartAnge

        Do
            PointList.Add(RotatePoint(New Point(Radius, 0), AngleCounter))
            AngleCounter += 5
            If AngleCounter >= StartAnge + SwapAngle Then Exit Do
        Loop

        Return PointList
    End Function

    ''' <summary> Return the an array of points.</summary>  
    ''' <date> 09 NOV 2008 </date>
    ''' <remarks></remarks>
    Public Shared Function GetPointListFromGraphicsPath(ByVal SourceGraphicsPath As GraphicsPath) As List(Of Point)
        Dim PointList As New List(Of Point)
        If SourceGraphicsPath Is Nothing Then Return PointList

        ' Each path point is converted with CInt, so halves round to even.
        For Each Point As PointF In SourceGraphicsPath.PathPoints
            PointList.Add(New Point(CInt(Point.X), CInt(Point.Y)))
        Next

        Return PointList
    End Function

    ''' <summary> Return an array of snap axis based on the points of agraphicspath.</summary>  
    ''' <date> 22/08/2007 </date>
    ''' <remarks></remarks>
    Public Shared Function GetSnapAxisFromGraphicsPath(ByVal ParentGraphicalElement As VeltaNoGraphicalElement, _
    ByVal SourceGraphicsPath As GraphicsPath, Optional ByVal ExistingSnapAxis As List(Of VeltaNoSnapAxis) = Nothing) As List(Of VeltaNoSnapAxis)

        ' Adds one snap axis per consecutive pair of path points plus a closing axis from the
        ' first point to the last, all with undefined orientation: four points give three segment
        ' axes and one closing axis. An empty path throws on the first point; the exception is
        ' swallowed and the list comes back unchanged.
        If ExistingSnapAxis Is Nothing Then ExistingSnapAxis = New List(Of VeltaNoSnapAxis)

        If SourceGraphicsPath Is Nothing Then Return ExistingSnapAxis

        Dim FirstPoint As PointF
        Dim PreviousPoint As PointF

        Try

            FirstPoint = SourceGraphicsPath.PathPoints(0)

            Dim PathPointCounter As Integer = SourceGraphicsPath.PathPoints.Count - 1

            For SubPathPointCounter = 1 To PathPointCounter
                Dim StartPoint As PointF = SourceGraphicsPath.PathPoints(SubPathPointCounter - 1)
                Dim EndPoint As PointF = SourceGraphicsPath.PathPoints(SubPathPointCounter)

                ExistingSnapAxis.Add(New VeltaNoSnapAxis(ParentGraphicalElement, New Point(CInt(StartPoint.X), CInt(StartPoint.Y)), New Point(CInt(EndPoint.X), CInt(EndPoint.Y)), VeltaNoSnapAxis.AxisOrientations.Undefined))

                PreviousPoint = EndPoint

            Next

            ExistingSnapAxis.Add(New VeltaNoSnapAxis(ParentGraphicalElement, New Point(CInt(FirstPoint.X), CInt(FirstPoint.Y)), New Point(CInt(PreviousPoint.X), CInt(PreviousPoint.Y)), VeltaNoSnapAxis.AxisOrientations.Undefined))

        Catch ex As Exception

        End Try

        Return ExistingSnapAxis
    End Function

    ''' <summary>
    ''' Returns a new empty list here; overrides may supply the object's own snap axes.
    ''' </summary>
    Public Overrides Function SetSnapAxis(ByVal GraphicalContext As VeltaNoDictionary) As List(Of VeltaNoSnapAxis)
        Return New List(Of VeltaNoSnapAxis)
    End Function

    Public Overrides Sub CollectSnapAxis(ByRef SnapAxisCollector As VeltaNoSnapAxisCollector, ByVal GraphicalContext As VeltaNoDictionary)

    End Sub

    ''' <summary> Returns true if the angle is isothetic to the origin referential.</summary>  
    ''' <date> 31 MAR 2009 </date>
    ''' <remarks></remarks>
    Public Shared Function IsAngleOrthogonal(ByVal SourceAngle As Single) As Boolean
        ' Multiples of 90, including 0 and negatives such as -180, are orthogonal; 45 and 90.5 are
        ' not.
        If SourceAngle Mod 90 <> 0 Then Return False
        Return True
    End Function


    ''' <summary> Sort the graphical element list based on the posution on sheet.</summary>  
    ''' <date>14 JUL 2009 </date>
    ''' <remarks>Doesn't handle the d object.</remarks>
    Public Shared Function SortGraphicalElementsByPositionOnSheet(ByVal ObjectsToSort As List(Of VeltaNoGraphicalObject)) As List(Of VeltaNoGraphicalObject)

        ' Groups objects by the position index of their anchor relative to their top-level
        ' element, visits the groups in key order and keeps input order within a group.
        Dim SortedList As New SortedList(Of String, List(Of VeltaNoGraphicalObject))

        For Each ChildGraphicalObject As VeltaNoGraphicalObject In ObjectsToSort

            Dim PositionOnSheetIndex As String = ChildGraphicalObject.Position.Index(ChildGraphicalObject.TopLevelParentGraphicalElement)
            Dim ObjectList As List(Of VeltaNoGraphicalObject)

            If Not SortedList.ContainsKey(PositionOnSheetIndex) Then
                ObjectList = New List(Of VeltaNoGraphicalObject)
                SortedList.Add(PositionOnSheetIndex, ObjectList)
            End If

            ObjectList = SortedList(PositionOnSheetIndex)
            ObjectList.Add(ChildGraphicalObject)

        Next

        Dim ReturnList As New List(Of VeltaNoGraphicalObject)

        For Each PositionIndexObjectList As KeyValuePair(Of String, List(Of VeltaNoGraphicalObject)) In SortedList

            For Each NestedChildGraphicalObject As VeltaNoGraphicalObject In PositionIndexObjectList.Value
                ReturnList.Add(NestedChildGraphicalObject)
            Next

        Next


        Return ReturnList
    End Function

    ''' <summary> Sort a graphical dictionary based on global graphical position.</summary>  
    ''' <date> 07 NOV 2010 </date>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function SortGraphicalObjectsBasedOnGlobalGraphicalPosition(ByVal SourceGraphicalObjects As VeltaNoDictionary) As VeltaNoDictionary

        ' Orders objects by sheet, using each sheet's place in the root work object's GetAllSheets
        ' list, and within a sheet by the top-left position index. The first object decides which
        ' work object's sheets are used; objects without a sheet in a work object, or without a
        ' Position, are left out. Any exception returns the input unchanged.
        Dim ReturnedDictionary As New VeltaNoDictionary
        Dim GraphicalObject As VeltaNoGraphicalObject

        ' Empty input, a non-graphical first entry or no root work object returns the input
        ' collection itself.
        If SourceGraphicalObjects.Count = 0 Then Return SourceGraphicalObjects

        'Get the work object.
        GraphicalObject = TryCast(SourceGraphicalObjects.List(0), VeltaNoGraphicalObject)
        If GraphicalObject Is Nothing Then Return SourceGraphicalObjects

        Dim ParentWorkObject As VeltaNoWorkObject = GraphicalObject.RootWorkObject

        If ParentWorkObject Is Nothing Then Return SourceGraphicalObjects

        'List all the sheets in the work object.
        Dim SheetList As List(Of VeltaNoObject) = ParentWorkObject.GetAllSheets()

        Try
            'Loop through each object of the collection to sort and group them on the corresponding sorted in order position index.
            Dim DoubleSortedObjects As New SortedList(Of Integer, SortedList(Of String, VeltaNoGraphicalObject)) 'sorted object list containing a sorted objects list index on the global position of each object.
            For Each GraphicalObjectToSort As VeltaNoGraphicalObject In SourceGraphicalObjects.List
                'Yes? Add to the corresponding sorted object dictionary.
                If GraphicalObjectToSort.ParentSheet(True) IsNot Nothing AndAlso GraphicalObjectToSort.ParentSheet(True).ParentWorkObject IsNot Nothing Then

                    ' A sheet missing from the list gets index -1 and so sorts before every listed
                    ' sheet.
                    Dim SheetIndex As Integer = SheetList.IndexOf(GraphicalObjectToSort.ParentSheet(True))
                    Dim GlobalPositionSortedObjects As SortedList(Of String, VeltaNoGraphicalObject)
                    If DoubleSortedObjects.ContainsKey(SheetIndex) Then
                        GlobalPositionSortedObjects = DoubleSortedObjects.Item(SheetIndex)
                    Else
                        GlobalPositionSortedObjects = New SortedList(Of String, VeltaNoGraphicalObject)
                        DoubleSortedObjects.Add(SheetIndex, GlobalPositionSortedObjects)
                    End If

                    If GraphicalObjectToSort.Position Is Nothing Then Continue For
                    ' A numeric suffix makes equal position indexes unique: two objects at index P
                    ' are stored as P0 and P1, in input order.
                    Dim ID As Integer = 0
                    Dim PositionIndex As String = GraphicalObjectToSort.TopLeftPosition.Index(GraphicalObjectToSort.TopLevelParentGraphicalElement)
                    Do
                        Dim AltID As String = PositionIndex & ID.ToString

                        If Not GlobalPositionSortedObjects.ContainsKey(AltID) Then
                            GlobalPositionSortedObjects.Add(AltID, GraphicalObjectToSort)
                            Exit Do
                        End If
                        ID += 1
                    Loop
                End If
            Next

            For Each KeyValuePair As KeyValuePair(Of Integer, SortedList(Of String, VeltaNoGraphicalObject)) In DoubleSortedObjects
                Dim Objects As SortedList(Of String, VeltaNoGraphicalObject) = KeyValuePair.Value
                For Each GlobalKeyValuePair As KeyValuePair(Of String, VeltaNoGraphicalObject) In Objects
                    Dim GraphicalObjectToAdd As VeltaNoGraphicalObject = GlobalKeyValuePair.Value
                    ReturnedDictionary.Add(GraphicalObjectToAdd)
                Next
            Next

            Return ReturnedDictionary

        Catch ex As Exception
            Return SourceGraphicalObjects

        End Try

    End Function

    ''' <summary>
    ''' Suggests 0 or 90 degrees for a work block dropped at the mouse position when auto-rotation
    ''' is on. The block needs a connection point at its own origin, and the mouse must lie on a
    ''' connection oriented for rotation. Each block connection point is then tested at its stored
    ''' position and at that position turned 90 degrees, both offset by the mouse, and 90 is
    ''' returned when the turned placement lands on more connections.
    ''' </summary>
    Public Function GetImpliedAngle(ByVal SourceGraphicalObject As VeltaNoGraphicalObject, ByVal ScaledMousePosition As Point) As Integer

        Try
            If Not Session.AutoRotateSymbol Then Return 0

            Dim SourceWorkBlock As VeltaNoWorkBlock = TryCast(SourceGraphicalObject, VeltaNoWorkBlock)
            If SourceWorkBlock Is Nothing Then Return 0

            Dim OrientableConnectionPoint As VeltaNoConnectionPoint = Nothing
            For Each ConnectionPoint As VeltaNoConnectionPoint In SourceWorkBlock.ConnectionPoints.List
                If ConnectionPoint.StoredPosition.IsEmpty Then
                    OrientableConnectionPoint = ConnectionPoint
                    Exit For
                End If
            Next

            If OrientableConnectionPoint Is Nothing Then Return 0

            Dim CoordinateAngle As Single = 0

            If Me.CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEC Then
                CoordinateAngle = 90
            End If

            Dim MouseOverObject As Boolean = False

            'Mouse position must be over either a connectionpoint or line to clear ambiguities.
            For Each Connection As VeltaNoConnection In Me.ConnectionList
                If Connection.IsOrientedForRotation Then
                    If Connection.Overlaps(ScaledMousePosition, Me) Then
                        MouseOverObject = True
                        Exit For
                    End If
                End If
            Next


            If MouseOverObject = False Then Return 0

            Dim FirstRightSidedOverlappingConnections As Integer = 0
            Dim FirstLeftSidedOverlappingConnections As Integer = 0

            Dim RightSidedOverlappedConnection As New VeltaNoDictionary
            Dim LeftSidedOverlappedConnection As New VeltaNoDictionary

            For Each ConnectionPoint As VeltaNoConnectionPoint In SourceWorkBlock.ConnectionPoints.List
                'Start with the right side.
                Dim FirstConnectionPointTargetedPosition As Point = ConnectionPoint.StoredPosition
                Dim RightSidedOverlappingPosition As Point = FirstConnectionPointTargetedPosition
                RightSidedOverlappingPosition.Offset(ScaledMousePosition)


                ' For a block point at (0,40) and the mouse at (100,100), the unturned test point
                ' is (100,140) and the turned one is (-40,0), offset to (60,100).
                Dim SecondConnectionPointTargetedPosition As Point = GetRotatedPoint(FirstConnectionPointTargetedPosition, 90)

                Dim SecondTestedPosition As Point = SecondConnectionPointTargetedPosition
                SecondTestedPosition.Offset(ScaledMousePosition)

                For Each Connection As VeltaNoConnection In Me.ConnectionList
                    If Connection.Overlaps(RightSidedOverlappingPosition, Me) Then
                        FirstRightSidedOverlappingConnections += 1
                        RightSidedOverlappedConnection.Add(Connection)
                    End If

                    If Connection.Overlaps(SecondTestedPosition, Me) Then
                        FirstLeftSidedOverlappingConnections += 1
                        LeftSidedOverlappedConnection.Add(Connection)
                    End If

                Next

            Next

            ' The turned placement must hit strictly more connections than the unturned one; a tie
            ' keeps the default of 0.
            If FirstLeftSidedOverlappingConnections + LeftSidedOverlappedConnection.Count > FirstRightSidedOverlappingConnections + RightSidedOverlappedConnection.Count Then
                Return 90
            End If

        Catch ex As Exception

        End Try

        ' Any exception, or any failed precondition above, gives 0.
        Return 0

    End Function

#Region "BACK"


    ''' <summary>
    ''' Angle suggestion based on the connection point opposite the block's origin point, searched
    ''' at CoordinateAngle and then at CoordinateAngle + 180: a connection under that opposite point
    ''' placed unturned gives 0, and a vertical connection under it turned by 90 gives 90.
    ''' </summary>
    Public Function GetImpliedAngle_OLD(ByVal SourceGraphicalObject As VeltaNoGraphicalObject, ByVal ScaledMousePosition As Point) As Integer

        Try
            Dim SourceWorkBlock As VeltaNoWorkBlock = TryCast(SourceGraphicalObject, VeltaNoWorkBlock)
            If SourceWorkBlock Is Nothing Then Return 0

            Dim OrientableConnectionPoint As VeltaNoConnectionPoint = Nothing
            For Each ConnectionPoint As VeltaNoConnectionPoint In SourceWorkBlock.ConnectionPoints.List
                If ConnectionPoint.StoredPosition.IsEmpty Then
                    OrientableConnectionPoint = ConnectionPoint
                    Exit For
                End If
            Next

            If OrientableConnectionPoint Is Nothing Then Return 0

            Dim CoordinateAngle As Single = 0

            If Me.CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEC Then
                CoordinateAngle = 90
            End If

            Dim OpposedConnectionPoint As VeltaNoConnectionPoint = SourceWorkBlock.GetOpposedConnectionPoint(Nothing, _
                            OrientableConnectionPoint, CoordinateAngle)


            'If no point exisits at 90, test in the other way.
            If OpposedConnectionPoint Is Nothing Then
                OpposedConnectionPoint = SourceWorkBlock.GetOpposedConnectionPoint(Nothing, _
                                OrientableConnectionPoint, CoordinateAngle + 180)

                If OpposedConnectionPoint Is Nothing Then Return 0

            End If

            Dim MouseOverObject As Boolean = False

            'Mouse position must be over either a connectionpoint or line to clear ambiguities.
            For Each Connection As VeltaNoConnection In Me.ConnectionList
                If Connection.Orientation(Me) = 90 Or Connection.Orientation(Me) = 270 Then
                    If Connection.Overlaps(ScaledMousePosition, Me) Then
                        MouseOverObject = True
                        Exit For
                    End If
                End If
            Next

            Dim OpposedConnectionPointPosition = OpposedConnectionPoint.StoredPosition
            Dim TargetedVerticalPosition = OpposedConnectionPointPosition
            TargetedVerticalPosition.Offset(ScaledMousePosition)

            For Each Connection As VeltaNoConnection In Me.ConnectionList
                If Connection.Overlaps(TargetedVerticalPosition, Me) Then
                    Return 0
                End If
            Next


            Dim TargetedOrientedPosition = GetRotatedPoint(OpposedConnectionPointPosition, 90)
            TargetedOrientedPosition.Offset(ScaledMousePosition)

            For Each Connection As VeltaNoConnection In Me.ConnectionList
                If Connection.Orientation(Me) = 90 Or Connection.Orientation(Me) = 270 Then
                    If Connection.Overlaps(TargetedOrientedPosition, Me) Then
                        Return 90
                    End If
                End If
            Next


        Catch ex As Exception

        End Try

        Return 0

    End Function

#End Region

    ''' <summary>
    ''' Visibility per listed source object, filled by GetDisplayedValuePerListedObject and
    ''' discarded by both reset methods.
    ''' </summary>
    Private _CashedDisplayedValuePerListedObject As Dictionary(Of VeltaNoObject, Boolean)
    ''' <summary>
    ''' Reads this object's 'Displayed' property once for each listed source object and caches the
    ''' answer. A Nothing source counts as displayed, and so does a class without that definition;
    ''' otherwise only a trimmed value equal to cstVeltaNoTRUE keeps the object displayed.
    ''' </summary>
    Private Function GetDisplayedValuePerListedObject(ByVal ListedObject As VeltaNoObject) As Boolean
        If ListedObject Is Nothing Then Return True

        If _CashedDisplayedValuePerListedObject Is Nothing Then _CashedDisplayedValuePerListedObject = New Dictionary(Of VeltaNoObject, Boolean)

        If Not _CashedDisplayedValuePerListedObject.ContainsKey(ListedObject) Then

            Dim ByPassingOnAlready As Boolean = False
            ' The global bypass of cached query values is switched on for the read and switched
            ' off afterwards only if this call switched it on, so an outer caller's bypass
            ' survives nested calls.
            If VeltaNoQueryResult.ByPassCashedValue = True Then
                ByPassingOnAlready = True
            Else
                VeltaNoQueryResult.ByPassCashedValue = True
            End If

            Dim DisplayedValue As Boolean = True

            Dim DisplayedPropertyDefinition As VeltaNoPropertyDefinition = Me.Class.ItemByName("Displayed", True)

            If DisplayedPropertyDefinition IsNot Nothing Then
                If DisplayedPropertyDefinition.GetValue(Me, True).Trim <> cstVeltaNoTRUE Then
                    DisplayedValue = False
                End If
            End If

            _CashedDisplayedValuePerListedObject.Add(ListedObject, DisplayedValue)
            If Not ByPassingOnAlready Then VeltaNoQueryResult.ByPassCashedValue = False
        End If

        Return _CashedDisplayedValuePerListedObject.Item(ListedObject)
    End Function


    Public Overridable Sub JustGotInserted()

    End Sub


    ''' <summary> Draw reference cross.</summary>   
    ''' <remarks>Overrided in graphical object near the position.</remarks>
    ''' <date>1/03/2007</date>
    Public Sub DrawReferenceCross(ByVal RootGraphicalElement As VeltaNoGraphicalElement, _
                                                     ByVal GraphicalDisplayGraphics As Graphics, _
                                                     ByVal ZoomRatio As Single, _
                                                     ByVal ShowGrid As Boolean, _
                                                     ByVal BackColor As Color, _
                                                     Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                                     Optional ByVal ConsiderScale As Boolean = True, _
                                                     Optional ByVal ForThumbnail As Boolean = False, _
                                                     Optional SourceAngle As Integer = 0, _
                                                     Optional ByVal SourceScale As Single = 1, _
                                                     Optional MarginOffSet As Point = Nothing)


        Const IndicatorAngle As Integer = 0
        Dim ReferencePointPosition As New Point(0, 0)

        Dim CurrentTransformationOffSetRatio As Single
        Dim CurrentTransformationOffSetRatioLayoutScaling As Single
        ' With a graphical parent and scaling on, positions scale by the parent's combined scales,
        ' while the cross size scales by the combined layout scales of the grandparent, or of the
        ' parent when there is none; both include the zoom and SourceScale. Otherwise both ratios
        ' are the zoom alone.
        If Me.ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            CurrentTransformationOffSetRatio = Me.ParentGraphicalElement.GetCombinedScalesEx() * ZoomRatio * SourceScale
            If Me.ParentGraphicalObject.ParentGraphicalElement IsNot Nothing Then
                CurrentTransformationOffSetRatioLayoutScaling = Me.ParentGraphicalObject.ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
            Else
                CurrentTransformationOffSetRatioLayoutScaling = Me.ParentGraphicalObject.GetCombinedScalesEx(True) * ZoomRatio
            End If

            CurrentTransformationOffSetRatioLayoutScaling *= SourceScale

        Else
            CurrentTransformationOffSetRatio = ZoomRatio
            CurrentTransformationOffSetRatioLayoutScaling = ZoomRatio
        End If

        ' The drawing-area offset is converted into model units: an offset of (200,100) with a
        ' ratio of 2 becomes (100,50).
        Dim CurrentDrawingAreaXOffSet As Integer = CInt(DrawingAreaOffSet.X / CurrentTransformationOffSetRatio)
        Dim CurrentDrawingAreaYOffSet As Integer = CInt(DrawingAreaOffSet.Y / CurrentTransformationOffSetRatio)
        Dim RealDrawingAreaOffsets As New Point(CurrentDrawingAreaXOffSet, CurrentDrawingAreaYOffSet)

        ' The shared cross path is cloned so scaling and translation never alter it; the clone and
        ' the transformed path are both disposed at the end.
        Dim CopiedReferencePointCrossGraphics As GraphicsPath = CType(VeltaNoLayoutBlock.ReferencePointCrossGraphics.Clone, GraphicsPath)

        'Translate the path to the indicator path.
        ReferencePointPosition = Me.[DisplayedPosition](RootGraphicalElement, False, ConsiderScale)
        ' The cross is scaled by the layout ratio, rotated by this object's angle and moved to its
        ' displayed position, then shifted by the margin at zoom times the root's scale.
        Dim ThisGraphicalObjectPath As GraphicsPath = GetScaledAndTranslatedPath(CopiedReferencePointCrossGraphics, 1, CurrentTransformationOffSetRatioLayoutScaling, _
            Me.Angle, ReferencePointPosition, RealDrawingAreaOffsets)

        ThisGraphicalObjectPath = GetPathOffSetted(ThisGraphicalObjectPath, ZoomRatio * RootGraphicalElement.Scale, MarginOffSet)


        GraphicalDisplayGraphics.DrawPath(VeltaNoGraphicalBlock.ReferencePointPen(BackColor), ThisGraphicalObjectPath)
        ThisGraphicalObjectPath.Dispose()
        CopiedReferencePointCrossGraphics.Dispose()


    End Sub

    ''' <summary> If Condition overridden when root is a library</summary>  
    ''' <date> 22 JUL 2008 </date>
    ''' <remarks></remarks>
    Public Overrides Sub SetContextualRevisionIfRequired()
        ' Library contents get no contextual revision.
        If Me.IsInLibrary Then Exit Sub
        MyBase.SetContextualRevisionIfRequired()
    End Sub

    Protected Overrides Sub ShowID()
        ' Shows the anchor's position index relative to the top-level element as the identifier.
        Session.ShowMessage(Me.Position.Index(Me.TopLevelParentGraphicalElement), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Closed is written as one byte after all base data; LoadFromStream reads it back at the same
    ''' place.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As BinaryWriter) As Boolean
        Dim Result As Boolean = MyBase.SaveToFile(Writer)
        Writer.Write(_Closed)
        Return Result
    End Function


    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses

        Dim ReturnedValue As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)

        ' Read for every file version, since FileVersion is not checked here, so each stream read
        ' this way must carry the byte right after the base data.
        _Closed = CBool(Reader.ReadBoolean)

        Return ReturnedValue

    End Function

#Region "Clearing UI Values"

    ''' <summary>
    ''' Child-changed notifications climb to the outermost graphical object, and only there do they
    ''' reach the base event.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        If Not Me.ParentGraphicalObject Is Nothing Then
            Me.Parent.RaiseEvent_ObjectChildrenChanged()
        Else
            If Not Session.ActiveUI Is Nothing Then
                If Not (Session.UpdateConnectionsInProgress Or Session.ActiveUI.UserActionInProcess) Then
                End If
            End If

            MyBase.RaiseEvent_ObjectChildrenChanged()
        End If

    End Sub


    ''' <summary>
    ''' Unlike the children-changed event, every level raises its own refresh after asking its
    ''' parent to do the same, so refreshes run from the top down to this object.
    ''' </summary>
    Public Overrides Sub Raise_UIRefresh()
        If Me.ParentGraphicalObject IsNot Nothing Then Me.Parent.Raise_UIRefresh()
        MyBase.Raise_UIRefresh()
    End Sub


    ''' <summary>
    ''' Same order as Raise_UIRefresh: the parent chain is notified first, then this object's base
    ''' event, with the same value holder.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)

        If Me.ParentGraphicalObject IsNot Nothing Then Me.Parent.RaiseEvent_ObjectValueChanged(ValueHolder)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub

#End Region

#End Region

End Class
