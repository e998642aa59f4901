Imports RalraRia

Public Class VeltaNoGroundTerminalJunction
    Inherits VeltaNoTerminalJunction

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Sub New(ByVal ParentWorkObject As VeltaNoWorkObject,
            Optional ByVal ClassName As String = "Ground terminal junction",
            Optional ByVal FlowThrough As Boolean = True,
            Optional ByVal IsSystem As Boolean = False,
            Optional ByVal [ReadOnly] As Boolean = False,
            Optional ByVal FromDerivedClass As Boolean = False,
            Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing)
        ' The closing True is passed in the FromDerivedClass position, so this constructor
        ' raises the child-added event itself rather than the base. Whatever FlowThrough the
        ' caller passes, True is forwarded to the base.
        MyBase.New(ParentWorkObject, ClassName, "Ground junction", True, IsSystem, [ReadOnly], True, ReferenceWorkBlock)

        ' On a creation error, return before the parent is told about a child that was not
        ' fully built.
        If MyBase.CreationError Then Exit Sub

        'Raise Child Added event
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub


    ''' <summary>
    ''' map this ground terminal junction.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AssociatePortsToGround()
        Dim ContextualLink As VeltaNoRelationalLink
        ' The ground is created on first use when the root object does not have one yet.
        Dim ParentConnectionPortGroup As VeltaNoGround = RootWorkObject.GetOrCreateGround()

        'Associate Ground Junction with connection port groups.
        ContextualLink = ConnectionPort1.LinkWith(ParentConnectionPortGroup.CurrentConnectionPortGroup, "GroupedIn")
        ContextualLink = ConnectionPort2.LinkWith(ParentConnectionPortGroup.CurrentConnectionPortGroup, "GroupedIn")
        ContextualLink = BridgeConnectionPort.LinkWith(ParentConnectionPortGroup.CurrentConnectionPortGroup, "GroupedIn")
    End Sub


    ''' <summary>
    ''' Override of the MapConnectionPortGroups function defined in connection points.
    ''' Note that we will create a brand new connection port group instead of using the datalayers connection port group
    ''' It has to do with the fact that different data layers can use the same objects but with different item structure.
    ''' We then want to avoid port groups from being shared accross different layers
    ''' </summary>
    ''' <param name="LinkedWorkBlock"></param>
    ''' <param name="ParentContextualLink"></param>
    ''' <param name="OverrideItemStructure"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function MapConnectionPortGroups(ByVal LinkedWorkBlock As VeltaNoWorkBlock, ByVal ParentContextualLink As VeltaNoRelationalLink, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As Boolean
        Dim ParentConnectionPortGroup As VeltaNoGround

        'Get the ground
        If RootWorkObject Is Nothing Then Return True
        ParentConnectionPortGroup = RootWorkObject.GetOrCreateGround()

        'Loop in Working block connection point group and map datalayers accordingly.
        For Each CPGroup As VeltaNoConnectionPointGroup In LinkedWorkBlock.ConnectionPointGroups.List
            ' Each connection point group links straight to this junction, not to a port
            ' group, so every group of the block represents the one junction.
            CPGroup.LinkWith(Me, "Represents") 'Connection point group represents this terminal junction.
        Next
        ' Always returns True, even when the block has no connection point groups.
        Return True
    End Function

    Protected Overrides Function MapConnectionPorts(ByVal LinkedWorkBlock As VeltaNoWorkBlock, ByVal ParentContextualLink As VeltaNoRelationalLink, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As Boolean
        'Loop in Working block connection point group and map datalayers accordingly.
        For Each CP As VeltaNoConnectionPoint In LinkedWorkBlock.ConnectionPoints.List
            ' Every connection point maps onto this junction itself. The result of each
            ' mapping is ignored and True is always returned.
            CP.MapWithConnectionPort(Me, Nothing, False, True, VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined)
        Next
        Return True
    End Function

End Class
