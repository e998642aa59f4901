''' <summary>
''' A work block that sits on a harness connection as an accessory. While its parent is a
''' connection, its position is the connection's position plus a fraction of the connection's length
''' along the connection's direction, and its angle follows the connection's orientation. Move
''' drives the behaviour: it finds the connection lying under the block and cuts and pastes the
''' block and its represented work object into that connection and the harness of its branch, or
''' back onto the top-level graphical object when nothing lies under it. The fraction is read lazily
''' from the class property "Position on connection" and cached until UpdateCashedProperty or
''' ResetCashedValues drops the cached definition.
''' </summary>
Public Class VeltaNoHarnessAccessoryBlock
    Inherits VeltaNoWorkBlock

#Region "construction"

    ''' <summary>
    ''' Blank constructor that only forwards the creation flag; no parent is notified here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Graphical block class object constructor
    ''' </summary>
    ''' <param name="Parent">Parent object</param>
    ''' <param name="SubObjects">List of subordonate objects</param>
    ''' <param name="ContextGraphicalElement"> The context in which the element will be displayed.</param>
    ''' <param name="GraphicalBlockClassName">Set to the specified subclassname if not Null</param>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   ByVal SubObjects As List(Of VeltaNoGraphicalObject), _
                   ByVal ContextGraphicalElement As VeltaNoGraphicalElement, _
                   Optional ByVal GraphicalBlockClassName As String = "Harness Accessory block", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ReferencePoint As System.Drawing.Point = Nothing)

        ' The work field class name passed to the base is always "Harness Accessory", whatever
        ' GraphicalBlockClassName says; the parent's child-added event is raised only when
        ' FromDerivedClass is False.
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "Harness Accessory", ReferencePoint, Nothing)
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

#End Region 'construction

#Region "Overloaded property"

    <System.Runtime.CompilerServices.IndexerName("Angle")> _
    Public Overrides Property Angle(Optional ByVal ChildConnectionPoint As VeltaNoConnectionPoint = Nothing) As Integer
        Get
            ' Starts from the base angle and, when parented to a connection, adds that
            ' connection's orientation in the top-level element's frame. Orientations strictly
            ' between 90 and 270 get 180 more: with base 10 and orientation 120 the result is 10 +
            ' 300 = 310, with orientation 45 it is 55, and exactly 90 or 270 are added unchanged.
            Dim AngleValue As Integer = MyBase.Angle(ChildConnectionPoint)

            If ParentConnection IsNot Nothing Then
                Dim ParentConnectionAngle = ParentConnection.Orientation(TopLevelParentGraphicalElement, Nothing)
                If ParentConnectionAngle > 90 AndAlso ParentConnectionAngle < 270 Then ParentConnectionAngle += 180
                AngleValue += CInt(ParentConnectionAngle)
            End If

            Return AngleValue

        End Get

        Set(ByVal Value As Integer)

            ' Only the base angle is written; the connection's orientation is not stored and is
            ' added again on every read.
            MyBase.Angle(ChildConnectionPoint) = Value
        End Set
    End Property

#End Region 'Overloaded property

#Region "Overriden property"

    ''' <summary>
    ''' The block always snaps to the grid, whatever the base class would decide.
    ''' </summary>
    Public Overrides ReadOnly Property ForcedToGrid As Boolean
        Get
            Return True
        End Get
    End Property

#End Region 'overriden propery

#Region "Inherited readonly property"

    Public ReadOnly Property ParentConnection() As VeltaNoConnection
        Get
            ' Nothing when the parent is not a connection, which is how the other members tell a
            ' free-standing accessory from one placed on a connection.
            Return TryCast(Parent(False), VeltaNoConnection)
        End Get
    End Property

#End Region 'Inherited readonly property

#Region "Overloaderd property"

    Public Overrides ReadOnly Property GetContextPosition(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal SkipFirstAngle As Boolean = False, Optional ByVal InducedAngle As Integer = 0) As System.Drawing.Point
        Get
            Dim CorrigatePosition As Boolean = True

            ' Falls back to the base position when the block is not on a connection or the
            ' connection's ID is not a key of the given context, since the correction needs the
            ' connection to be part of that context.
            If CorrigatePosition = False OrElse ParentConnection Is Nothing OrElse GraphicalContext.ContainsKey(ParentConnection.ID) = False Then Return MyBase.GetContextPosition(GraphicalContext, SkipFirstAngle, InducedAngle)

            Dim CorrigatedGraphicalContext = New ElviNo.VeltaNoDictionary(GraphicalContext)
            ' The connection's position is computed in a copy of the context without this block,
            ' leaving the caller's dictionary unchanged.
            CorrigatedGraphicalContext.Remove(Me)

            ' Offset along the connection before rotation: X is length times the fraction and Y is
            ' zero, so a 200-long connection at fraction 0.25 gives (50, 0).
            Dim CorrigatedRelativePosition = New System.Drawing.Point(ParentConnection.Length * Me.PositionOnConnection, 0)
            Dim GraphicalContextElement As VeltaNoGraphicalElement = GraphicalContext.List(0)

            ' The offset is rotated by the connection's orientation as seen from the first element
            ' of the context, so the point follows the connection's actual direction.
            CorrigatedRelativePosition = VeltaNoGraphicalObject.GetRotatedPoint(CorrigatedRelativePosition, ParentConnection.Orientation(GraphicalContextElement, Nothing))

            Dim CorrigatedAbsolutePosition = ParentConnection.GetContextPosition(CorrigatedGraphicalContext, False, 0)
            ' With the connection at (10, 20) and orientation 0, the example above ends at (60,
            ' 20).
            CorrigatedAbsolutePosition.Offset(CorrigatedRelativePosition)

            Return CorrigatedAbsolutePosition
        End Get
    End Property

#End Region 'Overloaderd property

#Region "Cashed Fields"

    ''' <summary>
    ''' The definition and the value read through it are filled together; setting the definition
    ''' back to Nothing is what forces a fresh read.
    ''' </summary>
    Private _CashedPositionOnConnectionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedPositionOnConnection As Single = Nothing

#End Region 'Cashed Fields

#Region "Cashed Properties"

    Private Property PositionOnConnection() As Single
        Get

            ' The value is reread only when the cached definition is Nothing; without a class or
            ' without the property definition the fraction is 0, which puts the block at the
            ' connection's own position.
            If _CashedPositionOnConnectionPropertyDefinition Is Nothing Then
                If [Class] Is Nothing Then Return 0

                _CashedPositionOnConnectionPropertyDefinition = [Class]("Position on connection", True)
                If _CashedPositionOnConnectionPropertyDefinition Is Nothing Then Return 0
                _CashedPositionOnConnection = _CashedPositionOnConnectionPropertyDefinition.GetValue(Me, True)
            End If

            Return _CashedPositionOnConnection

        End Get
        Set(ByVal value As Single)

            ' Writing the current value is a no-op and leaves the property store untouched.
            If value = Me.PositionOnConnection Then Return

            If [Class] Is Nothing Then Return
            _CashedPositionOnConnectionPropertyDefinition = [Class]("Position on connection", True)
            If _CashedPositionOnConnectionPropertyDefinition Is Nothing Then Return

            ' The fraction is stored as text; dropping the cached definition afterwards makes the
            ' next read fetch the stored value.
            _CashedPositionOnConnectionPropertyDefinition.SetValue(Me, value.ToString, True, False)

            _CashedPositionOnConnectionPropertyDefinition = Nothing
        End Set
    End Property

#End Region 'Cashed Properties

#Region "overriden process"

    ''' <summary>
    ''' Overridden with an empty body, so the base handling does not run when this block is pasted.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)

    End Sub

#End Region 'overriden process

#Region "overloaded move process"

    Public Function GetConnectionUnder(Optional ByVal PositionDelta As System.Drawing.Point = Nothing) As VeltaNoConnection

        ' Returns Nothing without a graphical parent, because the search runs over the top-level
        ' parent's connections.
        If ParentGraphicalObject Is Nothing Then Return Nothing

        Dim RelativeGraphicalContext = GetNaturalGraphicalContext(Nothing, Nothing)
        Dim GreatestConnection As VeltaNoConnection = Nothing
        Dim RelativePosition = GetContextPosition(RelativeGraphicalContext, False, 0)

        RelativePosition.Offset(PositionDelta)

        ' Right end of the block's span at its current position shifted by PositionDelta.
        Dim AbsoluteEndPosition = New System.Drawing.Point(RelativePosition.X + Me.DisplayedArea.Width, RelativePosition.Y)

        Dim SelectionArea = DisplayedArea
        ' A negative width anchored at the right end makes the rectangle reach back to the block's
        ' left edge, so it covers the block's whole width at the tested position.
        SelectionArea.Width = -SelectionArea.Width
        SelectionArea.Location = AbsoluteEndPosition


        ' The first connection whose hit test reports a partial overlap wins; other results are
        ' ignored, and Nothing comes back when none overlaps partially.
        For Each ChildConnection In TopLevelParentGraphicalObject.ConnectionList
            If ChildConnection.SelectionAreaHitTest(RelativeGraphicalContext, SelectionArea, False, Nothing) = SelectionAreaResults.Partial Then
                GreatestConnection = ChildConnection
                Exit For
            End If
        Next

        Return GreatestConnection


    End Function

    Public Overloads Overrides Sub Move(ByVal Context As VeltaNoDictionary, _
                                        ByVal InputRelativeDelta As System.Drawing.Point, _
                                        ByVal ZoomRatio As Single, _
                                        ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, _
                                        Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, _
                                        Optional ByVal ParentMove As Boolean = False, _
                                        Optional ByVal MustRaiserefresh As Boolean = True)

        ' A free block is moved by the base first and then searches under its new place; a block
        ' already on a connection skips the base move and uses its current position plus the delta
        ' both as target point and as search shift. The rest of the method reattaches the block
        ' and its work object to match what was found.
        Dim ConnectionUnder As VeltaNoConnection = Nothing
        Dim RelativePositionUnderCursor As New System.Drawing.Point
        'Super move
        If ParentConnection Is Nothing Then

            MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)

            ConnectionUnder = GetConnectionUnder()

            Dim OwnParentContext As New VeltaNoDictionary(Context)
            OwnParentContext.Add(Me, "")

            RelativePositionUnderCursor = Me.GetContextPosition(OwnParentContext, False, 0)

        Else
            RelativePositionUnderCursor = Me.GetContextPosition(Context, False, 0)
            RelativePositionUnderCursor.Offset(InputRelativeDelta)

            ConnectionUnder = GetConnectionUnder(InputRelativeDelta)

        End If

        Dim BranchUnder As VeltaNoHarnessBranch = Nothing
        ' Only the first net branch of the connection is considered; if it is not a harness branch
        ' the block is handled as if no branch were under it.
        If ConnectionUnder IsNot Nothing Then BranchUnder = TryCast(ConnectionUnder.AssociatedNetBranches.List(0), VeltaNoHarnessBranch)

        Dim RelativeParent As VeltaNoHarnessAccessoryBlock = Me
        If BranchUnder IsNot Nothing Then

            ' The represented work object must live under the harness of the branch below: it is
            ' created there when missing, or cut and pasted there when it sits under another
            ' parent.
            If RepresentedWorkObject Is Nothing Then
                CreateWorkObjectIfNeeded(BranchUnder.ParentHarness, False)
            ElseIf RepresentedWorkObject.Parent(False) IsNot BranchUnder.ParentHarness Then
                ' Synchronous paste is switched on around this cut/paste pair and off again
                ' afterwards.
                Session.ClipBoard.NoneAsynchronusPaste = True
                RepresentedWorkObject.Cut(True, False, False)
                BranchUnder.ParentHarness.Paste(False, False, True, Nothing)
                Session.ClipBoard.NoneAsynchronusPaste = False
            End If

            'If the connection under is not our connection
            If ConnectionUnder IsNot Me.ParentConnection Then
                Session.ClipBoard.NoneAsynchronusPaste = True
                ' After cutting itself and pasting onto the new connection, the block on the
                ' connection is the first pasted object rather than Me; its stored position is
                ' cleared because its place now comes from the connection, and later updates go
                ' through RelativeParent.
                Me.Cut(True, False, False)
                Dim PastedObjects = ConnectionUnder.Paste(False, False, True, Nothing)
                Session.ClipBoard.NoneAsynchronusPaste = False

                If PastedObjects IsNot Nothing AndAlso PastedObjects.Count > 0 Then
                    Dim NewHarnessNodeRelativeParent = TryCast(PastedObjects(0), VeltaNoHarnessAccessoryBlock)
                    If NewHarnessNodeRelativeParent IsNot Nothing Then
                        NewHarnessNodeRelativeParent.StoredPosition = Nothing
                    End If
                    RelativeParent = NewHarnessNodeRelativeParent
                End If


            End If

            ' The fraction becomes the connection's closest relative position to the target point,
            ' and the connection's caches are reset so its cached values are recomputed.
            RelativeParent.PositionOnConnection = RelativeParent.ParentConnection.GetClosestRelativePosition(RelativePositionUnderCursor)
            If RelativeParent.ParentConnection IsNot Nothing Then RelativeParent.ParentConnection.ResetCashedValues(True)

        Else

            ' With no harness branch under the block, its work object belongs under the root work
            ' object instead, created or moved there.
            If RepresentedWorkObject Is Nothing Then
                CreateWorkObjectIfNeeded(Me.RootWorkObject, False)
            ElseIf RepresentedWorkObject.Parent(False) IsNot Me.RootWorkObject Then
                RepresentedWorkObject.Cut(True, False, False)
                Me.RootWorkObject.Paste(False, False, True, Nothing)
            End If

        End If

        ' Dropped off every connection while still parented to one: the block is cut and pasted
        ' onto the top-level graphical object, and the pasted block keeps the target point as its
        ' stored position because it no longer derives one from a connection.
        If ConnectionUnder Is Nothing AndAlso ParentConnection IsNot Nothing Then

            Session.ClipBoard.NoneAsynchronusPaste = True
            Me.Cut(False, False, True)
            Dim PastedObjects = TopLevelParentGraphicalObject.Paste(False, False, True, Nothing)
            Session.ClipBoard.NoneAsynchronusPaste = False


            If PastedObjects IsNot Nothing AndAlso PastedObjects.Count > 0 Then
                Dim HarnessAccessoryBlock = TryCast(PastedObjects(0), VeltaNoHarnessAccessoryBlock)
                If HarnessAccessoryBlock IsNot Nothing Then HarnessAccessoryBlock.StoredPosition = RelativePositionUnderCursor
            End If

        End If

    End Sub

#End Region 'overloaded move process

#Region "Cashed property update"

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)

        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' Only an update of the "Position on connection" definition clears this cache; other
        ' definitions are left to the base.
        If ReferencePropertyDefinition Is _CashedPositionOnConnectionPropertyDefinition Then
            _CashedPositionOnConnectionPropertyDefinition = Nothing
        End If

    End Sub

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        ' When the base reports that nothing was reset, the cached definition is kept and False is
        ' passed on.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        _CashedPositionOnConnectionPropertyDefinition = Nothing

        Return True
    End Function


#End Region 'Cashed property update


#Region "Overriden methods"


#End Region 'Overriden methods

End Class
