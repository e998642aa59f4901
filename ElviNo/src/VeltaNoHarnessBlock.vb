''' <summary>
''' A work block for a harness, placed through a connection point and angled like the first
''' connection attached to that point. SetPosition creates that connection point on first placement
''' and afterwards moves it, and Angle reads the connections from it. The "Should split harness
''' branch" flag is read lazily from the class property definition and cached, and ResetCashedValues
''' or UpdateCashedProperty drops the cached definition so the next read fetches the stored text
''' again.
''' </summary>
Public Class VeltaNoHarnessBlock
    Inherits VeltaNoWorkBlock

#Region "construction"

    ''' <summary>
    ''' Blank constructor that only forwards the creation flag; no parent is notified.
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
                   Optional ByVal GraphicalBlockClassName As String = "Harness block", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal WorkFieldClassName As String = "", _
                   Optional ByVal ReferencePoint As System.Drawing.Point = Nothing)

        ' The work field class name comes from the caller and defaults to empty; the parent's
        ' child-added event is raised only when FromDerivedClass is False.
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, WorkFieldClassName, ReferencePoint, Nothing)
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

#End Region 'construction

#Region "Cashed fields"

    ''' <summary>
    ''' The cached flag is valid only while the definition field is not Nothing.
    ''' </summary>
    Private _CashedShouldSplitHarnessBranchPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShouldSplitHarnessBranch As Boolean

#End Region 'Cashed fields

#Region "Cashed Properties"

    Public Property ShouldSplitHarnessBranch() As Boolean
        Get

            ' The flag is reread only after the cached definition was dropped. A missing
            ' definition yields True without caching anything; otherwise only the exact TRUE
            ' constant gives True and any other stored text gives False.
            If _CashedShouldSplitHarnessBranchPropertyDefinition Is Nothing Then
                _CashedShouldSplitHarnessBranchPropertyDefinition = [Class]("Should split harness branch", True)
                If _CashedShouldSplitHarnessBranchPropertyDefinition Is Nothing Then Return True

                Dim ReturnedString As String = _CashedShouldSplitHarnessBranchPropertyDefinition.GetValue(Me, True)
                If ReturnedString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedShouldSplitHarnessBranch = True
                Else
                    _CashedShouldSplitHarnessBranch = False
                End If
            End If

            Return _CashedShouldSplitHarnessBranch
        End Get

        Set(ByVal value As Boolean)

            ' Writing the current value does nothing; otherwise the flag is stored as the TRUE or
            ' FALSE text constant, and nothing is written when the class lacks the definition.
            If Me.ShouldSplitHarnessBranch = value Then Return

            If _CashedShouldSplitHarnessBranchPropertyDefinition Is Nothing Then
                _CashedShouldSplitHarnessBranchPropertyDefinition = [Class]("Should split harness branch", True)
                If _CashedShouldSplitHarnessBranchPropertyDefinition Is Nothing Then Return
            End If

            If value = True Then
                _CashedShouldSplitHarnessBranchPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
            Else
                _CashedShouldSplitHarnessBranchPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End If

        End Set
    End Property

#End Region 'Cashed Properties

#Region "Cashed property update"

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports that nothing was reset, False is passed on and the cache is kept.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        _CashedShouldSplitHarnessBranchPropertyDefinition = Nothing
        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)

        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' Only an update of the flag's own definition clears the cache.
        If ReferencePropertyDefinition Is _CashedShouldSplitHarnessBranchPropertyDefinition Then _CashedShouldSplitHarnessBranchPropertyDefinition = Nothing
    End Sub

#End Region 'Cashed property update

#Region "Overriden methods"

#Region "Overloaded Property instancer"

    Public Overrides Sub SetPosition(ByVal NewPosition As System.Drawing.Point, Optional ByVal MustRefresh As Boolean = True)

        ' First placement: with no construction points yet, a new connection point is created at
        ' the position with the block as its first argument instead of moving an existing one, and
        ' Not MustRefresh is passed on to it.
        If ConstructionPoints.Count = 0 Then
            Dim CreatedConnectionPoint As New VeltaNoConnectionPoint(Me, NewPosition.X, NewPosition.Y, False, False, Not MustRefresh, True)
            Return
        End If

        ' Later placements move the existing position point by setting its relative coordinates.
        Position.RelativeX(1.0F, False) = NewPosition.X
        Position.RelativeY(1.0F, False) = NewPosition.Y
    End Sub

#Region "Set overloader"

    <System.Runtime.CompilerServices.IndexerName("Angle")> _
    Public Overrides Property Angle(Optional ByVal ChildConnectionPoint As VeltaNoConnectionPoint = Nothing) As Integer
        Get
            ' A block in a library keeps the base angle.
            If IsInLibrary = True Then

                Return MyBase.Angle(ChildConnectionPoint)
            End If

            If ParentGraphicalObject IsNot Nothing Then
                ' When the position is a connection point, the angle is the text angle of the
                ' first connected connection returned; with none connected, or when the position
                ' is not a connection point, the base angle is used.
                Dim ParentPosition = TryCast(Me.Position, VeltaNoConnectionPoint)
                If ParentPosition IsNot Nothing Then
                    For Each AssociatedConnection In ParentPosition.GetConnectedConnections(False)
                        Return AssociatedConnection.Value.TextAngle
                    Next
                End If

                Return MyBase.Angle(ChildConnectionPoint)
            End If

            Return MyBase.Angle(ChildConnectionPoint)

        End Get
        Set(ByVal Value As Integer)
            MyBase.Angle(ChildConnectionPoint) = Value
        End Set
    End Property

#End Region 'Set overloader

#End Region 'Overloaded Property instancer

#End Region 'Overriden methods

End Class
