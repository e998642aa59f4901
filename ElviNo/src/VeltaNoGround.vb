''' <summary>
''' The ground of a root work object (one per root, see VeltaNoWorkObject.GetOrCreateGround). Its
''' connection ports are the ground points of the schematics (they show "GND"), and the ports of
''' ground terminal junctions are grouped in its current connection port group, so every grounded
''' port is one potential.
''' </summary>
Public Class VeltaNoGround
    Inherits VeltaNoWorkObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' With a ReferenceWorkBlock the ground maps itself onto that block (its connection points
    ''' become ground ports).
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal ClassName As String = "Ground", Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)
        If CreationError Then Exit Sub

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' The flow-through port group grounded ports are grouped in: the first port group of the
    ''' ground, created when the ground has none.
    ''' </summary>
    Public ReadOnly Property CurrentConnectionPortGroup As VeltaNoConnectionPortGroup
        Get
            If ConnectionPortGroups.Count > 0 Then Return CType(ConnectionPortGroups.List(0), VeltaNoConnectionPortGroup)

            Dim NewConnectionPortGroup As New VeltaNoConnectionPortGroup(Me, "Connection port group", "Ground", True, False, False, False, Nothing)
            If NewConnectionPortGroup.CreationError Then Return Nothing
            _CashedConnectionPortGroups = Nothing
            Return NewConnectionPortGroup
        End Get
    End Property

End Class
