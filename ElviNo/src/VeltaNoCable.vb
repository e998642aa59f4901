Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Drawing.GDI
Imports System.Windows.Forms
Imports WW.Math
Imports RalraRia
Imports WW.Cad.IO

Partial Public Class VeltaNoCable
    Inherits VeltaNoEquipotential
    Implements IVeltaNoRoutableElement
    Implements IVeltaNoSubRoutedElement

    ''' <summary>
    ''' Builds an instance for the blank-creation path: the flag goes straight to the base
    ''' constructor and no cable-specific setup or child-added event happens here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Main constructor: builds the object under Parent, optionally maps it to a reference work
    ''' block, and announces it to the parent unless a derived class is constructing it.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal ClassName As String = "Cable", _
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ConnectionGroup As List(Of VeltaNoConnection) = Nothing)
        ' The base constructor takes the connection group as its second argument, ahead of the
        ' class name, so the order here differs from this constructor's own parameter order.
        MyBase.New(Parent, ConnectionGroup, ClassName, IsSystem, [ReadOnly], True)
        ' Any viewer status above -1 for "CreateObject:Cable" marks the creation as failed; the
        ' check runs after the base constructor, so the base object already exists when the error
        ' is raised.
        If Session.GetViewerStatusForFunctionCall("CreateObject:Cable", True) > -1 Then
            _CreationError = True
        End If
        ' Stops before mapping or notifying when either the base constructor or the viewer check
        ' flagged a creation error.
        If CreationError Then Exit Sub
        If ReferenceWorkBlock IsNot Nothing Then
            MapWithWorkBlock(ReferenceWorkBlock)
        End If
        ' When FromDerivedClass is True the child-added event is not raised here, so the calling
        ' constructor decides when listeners are notified.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Name is not stored on the instance; every read and write goes through the class's "Name"
    ''' property definition.
    ''' </summary>
    Public Overridable Property Name() As String
        Get
            Name = [Class]("Name", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class]("Name", True).SetValue(Me, value, True)
        End Set
    End Property

    ''' <summary>
    ''' Collects the equipotentials reachable from this cable: for each associated connection it
    ''' takes the connected OPRs, then every connection at each OPR's connection point, and keeps
    ''' each connection's associated equipotential. The result is cached until ResetCashedValues
    ''' clears it.
    ''' </summary>
    Public ReadOnly Property SubNets() As VeltaNoDictionary
        Get
            If _CashedSubNets Is Nothing Then
                Dim TempSubNets As New SortedList(Of String, VeltaNoDictionary)
                ' Three nested walks: associated connection, then its connected OPRs, then all
                ' connections meeting at each OPR's connection point.
                For Each CurrentAssociatedConnection As VeltaNoConnection In AssociatedConnections.List
                    For Each CurrentConnectedOPR As VeltaNoOPR In CurrentAssociatedConnection.GetConnectedOPRs(True).List
                        For Each KeyValue As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In CurrentConnectedOPR.ConnectionPoint.GetConnectedConnections(False)
                            Dim CurrentConnectedConnection As VeltaNoConnection = KeyValue.Value
                            ' Connections with no associated equipotential contribute nothing.
                            If CurrentConnectedConnection.AssociatedEquipotential IsNot Nothing Then
                                ' Equipotentials are grouped by their work ID value, read through
                                ' WorkIDProperty, not by object identity.
                                Dim CurrentAssociatedEquipotentialIDValue As String = CurrentConnectedConnection.AssociatedEquipotential.WorkIDProperty.GetValue(CurrentConnectedConnection.AssociatedEquipotential, True)
                                Dim CurrentEquipotentialDictionary As VeltaNoDictionary
                                ' The first equipotential seen for a given work ID is kept; later
                                ' ones with the same ID are skipped, so each ID yields one entry.
                                If TempSubNets.ContainsKey(CurrentAssociatedEquipotentialIDValue) Then
                                    CurrentEquipotentialDictionary = TempSubNets.Item(CurrentAssociatedEquipotentialIDValue)
                                Else
                                    CurrentEquipotentialDictionary = New VeltaNoDictionary
                                    ' Each per-ID dictionary only ever receives this single entry,
                                    ' added when the ID is first met.
                                    CurrentEquipotentialDictionary.Add(CurrentConnectedConnection.AssociatedEquipotential, "")
                                    TempSubNets.Add(CurrentAssociatedEquipotentialIDValue, CurrentEquipotentialDictionary)
                                End If
                            End If
                        Next
                    Next
                Next
                ' Flattening walks the SortedList, so the cached result is ordered by work ID
                ' string; for example IDs "B" then "A" found in that order come out as A, B.
                _CashedSubNets = New VeltaNoDictionary
                For Each CurrentKeyValue As KeyValuePair(Of String, VeltaNoDictionary) In TempSubNets
                    For Each CurrentEquipotential As VeltaNoEquipotential In CurrentKeyValue.Value.List
                        _CashedSubNets.Add(CurrentEquipotential, "")
                    Next
                Next
            End If

            Return _CashedSubNets
        End Get
    End Property

    ''' <summary>
    ''' Extends the base navigation objects with this cable's linked work blocks and every
    ''' connection its sub-wires are routed through, so a selection filtered by relation also
    ''' reaches those items.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            ' object for adding all relational objects to navigation objects list. (filtering all objects of selection command according to the ones that have a relation with the selected object)
            Dim ReturnedNavigationObjects As VeltaNoDictionary = MyBase.NavigationObjects
            ' case adding all connected connections to manual selection
            For Each CurrentLinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                ' Linked work blocks come first, then routed-through connections drawn from all
                ' sub-wires at any depth.
                ReturnedNavigationObjects.Add(CurrentLinkedWorkBlock, "")
            Next
            For Each CurrentConnection As VeltaNoConnection In RoutedThroughConnections.List
                ReturnedNavigationObjects.Add(CurrentConnection, "")
            Next
            ' returning current list of navigation objects including connected connections if there are ones
            Return ReturnedNavigationObjects
        End Get
    End Property

    ''' <summary>
    ''' Classifies the components this cable joins into source and destination sets, filling both
    ''' fields in one pass. The cable's first associated connection seeds the classification, then
    ''' each direct child wire adds its own pair; every later pair is placed relative to what
    ''' earlier pairs already put in the sets.
    ''' </summary>
    Public ReadOnly Property SourceComponents() As VeltaNoDictionary
        Get
            If _SourceComponents Is Nothing Then
                _SourceComponents = New VeltaNoDictionary
                ' Both fields are recreated together so DestinationComponents, which relies on
                ' this getter, always sees a set built in the same pass.
                _DestinationComponents = New VeltaNoDictionary
                If AssociatedConnections.Count > 0 Then
                    ' Only the first associated connection is used to seed the classification; any
                    ' further associated connections are not inspected here.
                    Dim FirstConnection As VeltaNoConnection = AssociatedConnections.List.Item(0)
                    Dim FirstConnectionPoint As VeltaNoConnectionPoint = FirstConnection.Position
                    Dim ConnectedConnectionPoints As List(Of VeltaNoConnectionPoint) = FirstConnectionPoint.GetConnectedConnectionPoints(Nothing, Nothing, False, False)
                    Dim FirstComponent As VeltaNoWorkObject = Nothing
                    Dim SecondComponent As VeltaNoWorkObject = Nothing
                    ' Scans the connection points linked to that connection's position and keeps
                    ' the grouping parent components of the first two that represent a port;
                    ' points without a represented port are skipped.
                    For Each CurrentConnectionPoint As VeltaNoConnectionPoint In ConnectedConnectionPoints
                        If CurrentConnectionPoint.RepresentedConnectionPort IsNot Nothing Then
                            Dim CurrentComponent As VeltaNoWorkObject = CurrentConnectionPoint.RepresentedConnectionPort.GetGroupingParentWorkObject
                            If FirstComponent Is Nothing Then
                                FirstComponent = CurrentComponent
                            Else
                                SecondComponent = CurrentComponent
                                Exit For
                            End If
                        End If
                    Next
                    ' With fewer than two ports found, the missing component is passed as Nothing;
                    ' with none found both are Nothing and the sort adds nothing.
                    SortSourceAndDestinationComponents(FirstComponent, SecondComponent)
                End If
                ' Only direct child wires are examined here; wires of child cables are not
                ' visited.
                For Each CurrentWire As VeltaNoWire In ChildrenWires.List
                    If CurrentWire.AssociatedConnections.Count > 0 Then
                        Dim ConnectedPorts As New VeltaNoDictionary
                        For Each CurrentConnection As VeltaNoConnection In CurrentWire.AssociatedConnections.List
                            ' Gathers every port reached from any of the wire's connections into
                            ' one dictionary so the first two entries give the wire's two ends.
                            For Each CurrentConnectionPort As VeltaNoConnectionPort In CurrentConnection.GetConnectedWorkObjectPorts(Nothing, False).List
                                ConnectedPorts.Add(CurrentConnectionPort, "")
                            Next
                        Next
                        Dim FirstWireConnection As VeltaNoConnection = TryCast(CurrentWire.AssociatedConnections.List.Item(0), VeltaNoConnection)
                        If FirstWireConnection IsNot Nothing Then
                            If ConnectedPorts.Count > 0 Then
                                Dim FirstPort As VeltaNoConnectionPort = ConnectedPorts.List.Item(0)
                                Dim SecondPort As VeltaNoConnectionPort = Nothing
                                ' Only the first two ports count; a wire reaching three or more
                                ' ports is classified from its first two alone.
                                If ConnectedPorts.Count > 1 Then SecondPort = ConnectedPorts.List.Item(1)
                                Dim FirstPortComponent As VeltaNoWorkObject = FirstPort.GetGroupingParentWorkObject
                                Dim SecondPortComponent As VeltaNoWorkObject = Nothing
                                If SecondPort IsNot Nothing Then SecondPortComponent = SecondPort.GetGroupingParentWorkObject
                                ' Each wire's pair is sorted against the sets built so far, so the
                                ' order of child wires can change which side a component ends up
                                ' on.
                                SortSourceAndDestinationComponents(FirstPortComponent, SecondPortComponent)
                            End If
                        End If
                    End If
                Next
            End If
            Return _SourceComponents
        End Get
    End Property

    ''' <summary>
    ''' Destination components are produced as a side effect of computing SourceComponents.
    ''' </summary>
    Public ReadOnly Property DestinationComponents() As VeltaNoDictionary
        Get
            ' Reading SourceComponents here fills _DestinationComponents; the local variable
            ' exists only to trigger that getter.
            If _DestinationComponents Is Nothing Then
                ' source components calculation also fills destination components
                Dim TempSourceComponents As VeltaNoDictionary = SourceComponents
            End If
            Return _DestinationComponents
        End Get
    End Property

    ''' <summary>
    ''' Maps the "Wire numbering type" text to the enum: text equal to cstNumbersWireNumberingType
    ''' gives Numbers, and any other text gives Colors. The converted value is reread only while the
    ''' cached definition is Nothing.
    ''' </summary>
    Public Property WireNumberingType() As WireNumberingTypes
        Get
            If _CashedWireNumberingTypePropertyDefinition Is Nothing Then
                ' reading "Wire numbering type" property value
                _CashedWireNumberingTypePropertyDefinition = [Class]("Wire numbering type", True)
                Dim CurrentWireNumberingTypeValue As String = _CashedWireNumberingTypePropertyDefinition.GetValue(Me, True)
                Select Case CurrentWireNumberingTypeValue
                    Case VeltaNoCable.cstNumbersWireNumberingType
                        _CashedWireNumberingType = WireNumberingTypes.Numbers
                    Case Else
                        _CashedWireNumberingType = WireNumberingTypes.Colors
                End Select
            End If
            Return _CashedWireNumberingType
        End Get
        Set(ByVal value As WireNumberingTypes)
            ' Reads the current value through the getter first, so writing the same value does no
            ' property write.
            If value = WireNumberingType Then Exit Property
            ' setting "Wire numbering type" property value
            _CashedWireNumberingTypePropertyDefinition = [Class]("Wire numbering type", True)
            ' Numbers is written as cstNumbersWireNumberingType and every other enum value as
            ' cstColorsWireNumberingType, matching how the getter decodes the text.
            Select Case value
                Case WireNumberingTypes.Numbers
                    _CashedWireNumberingTypePropertyDefinition.SetValue(Me, VeltaNoCable.cstNumbersWireNumberingType, True)
                Case Else
                    _CashedWireNumberingTypePropertyDefinition.SetValue(Me, VeltaNoCable.cstColorsWireNumberingType, True)
            End Select
            ' Clearing the definition forces the next read to reload and reconvert the value just
            ' written.
            _CashedWireNumberingTypePropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Boolean view of the "Flip" property, cached like the other typed properties; changing it
    ''' notifies every sub-wire and, through RaiseEvent_ObjectValueChanged, refreshes the ribbon.
    ''' </summary>
    Public Property Flip() As Boolean
        Get
            If _CashedFlipPropertyDefinition Is Nothing Then
                ' reading "Flip" property value
                _CashedFlipPropertyDefinition = [Class]("Flip", True)
                ' Only cstVeltaNoTRUE reads as True; any other text is False.
                Dim YESNOoObjectType As String = _CashedFlipPropertyDefinition.GetValue(Me, True)
                Select Case YESNOoObjectType
                    Case VeltaNoObject.cstVeltaNoTRUE
                        _CashedFlip = True
                    Case Else
                        _CashedFlip = False
                End Select
            End If
            Return _CashedFlip
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value again is a no-op, so sub-wires are not notified
            ' needlessly.
            If value = Flip Then Exit Property
            ' setting "Flip" property value
            _CashedFlipPropertyDefinition = [Class]("Flip", True)
            ' True is stored as cstVeltaNoTRUE and False as cstVeltaNoFALSE, the pair the getter
            ' decodes.
            Select Case value
                Case True
                    _CashedFlipPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True)
                Case Else
                    _CashedFlipPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True)
            End Select
            ' Drops the cached definition so the next read picks up the stored text.
            _CashedFlipPropertyDefinition = Nothing
            ' Every sub-wire at any depth raises a value-changed event, since wires nested in
            ' child cables are covered by AllSubWires too.
            For Each CurrentSubWire As VeltaNoWire In AllSubWires.List
                CurrentSubWire.RaiseEvent_ObjectValueChanged()
            Next
        End Set
    End Property

    ''' <summary>
    ''' Text of "List of values for wire numbering"; when the class has no such definition the
    ''' getter returns "Wire colors" instead.
    ''' </summary>
    Public Property ListOfValuesForWireNumbering() As String
        Get
            If _CashedListOfValuesForWireNumberingPropertyDefinition Is Nothing Then
                ' reading "List of values for wire numbering" property value
                _CashedListOfValuesForWireNumberingPropertyDefinition = [Class]("List of values for wire numbering", True)
                ' With the definition missing the field stays Nothing, so the fallback is
                ' recomputed on each read rather than cached.
                If _CashedListOfValuesForWireNumberingPropertyDefinition Is Nothing Then
                    _CashedListOfValuesForWireNumbering = "Wire colors"
                Else
                    _CashedListOfValuesForWireNumbering = _CashedListOfValuesForWireNumberingPropertyDefinition.GetValue(Me, True)
                End If
            End If
            Return _CashedListOfValuesForWireNumbering
        End Get
        Set(ByVal value As String)
            ' Compares with the current value first; when the class lacks the definition the new
            ' value is not stored anywhere.
            If value = ListOfValuesForWireNumbering Then Exit Property
            ' setting "List of Values for Wire Numbering" property value
            _CashedListOfValuesForWireNumberingPropertyDefinition = [Class]("List of values for wire numbering", True)
            If _CashedListOfValuesForWireNumberingPropertyDefinition IsNot Nothing Then
                _CashedListOfValuesForWireNumberingPropertyDefinition.SetValue(Me, value, True)
            End If
            ' Clears the definition cache so the next read reloads the stored text.
            _CashedListOfValuesForWireNumberingPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Exclusive gives the harness branches this cable itself is linked to through "RoutedThrough";
    ''' non-exclusive adds the branches each sub-wire is exclusively routed through. For example,
    ''' with the cable on branch B1 and one wire on B2, Exclusive is {B1} and the inclusive set is
    ''' {B1, B2}.
    ''' </summary>
    Public ReadOnly Property RoutedThrough(ByVal Exclusive As Boolean) As VeltaNoDictionary
        Get
            ' The exclusive set is always built first because the inclusive set starts from it.
            If _CashedRoutedThroughExclusive Is Nothing Then
                _CashedRoutedThroughExclusive = New VeltaNoDictionary
                ' Case of cable that does not have a parent cable
                For Each CurrentLinkedObject As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "RoutedThrough").List
                    Dim CurrentHarnessBranch As VeltaNoHarnessBranch = TryCast(CurrentLinkedObject, VeltaNoHarnessBranch)
                    If CurrentHarnessBranch IsNot Nothing Then
                        _CashedRoutedThroughExclusive.Add(CurrentHarnessBranch, "")
                    End If
                Next
            End If

            ' The inclusive set is built only on the first non-exclusive request, so callers that
            ' ask only for Exclusive never pay for the sub-wire walk.
            If Exclusive = False AndAlso _CashedRoutedThroughInclusive Is Nothing Then
                _CashedRoutedThroughInclusive = New VeltaNoDictionary(_CashedRoutedThroughExclusive)
                For Each CurrentSubWire As VeltaNoWire In AllSubWires.List
                    ' Each sub-wire contributes only its own exclusive branches, so the walk does
                    ' not recurse through wire-level inclusive sets.
                    For Each CurrentHarnessBranch As VeltaNoHarnessBranch In CurrentSubWire.RoutedThrough(True).List
                        _CashedRoutedThroughInclusive.Add(CurrentHarnessBranch, "")
                    Next
                Next
            End If

            Select Case Exclusive
                Case True
                    Return _CashedRoutedThroughExclusive
                Case Else
                    Return _CashedRoutedThroughInclusive
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Union of the routed-through connections of all sub-wires at any depth, cached until
    ''' ResetCashedValues.
    ''' </summary>
    Public ReadOnly Property RoutedThroughConnections() As VeltaNoDictionary
        Get
            If _CashedRoutedThroughConnections Is Nothing Then
                _CashedRoutedThroughConnections = New VeltaNoDictionary
                For Each CurrentWire As VeltaNoWire In AllSubWires.List
                    For Each CurrentConnection As VeltaNoConnection In CurrentWire.RoutedThroughConnections.List
                        _CashedRoutedThroughConnections.Add(CurrentConnection, "")
                    Next
                Next
            End If
            Return _CashedRoutedThroughConnections
        End Get
    End Property

    ''' <summary>
    ''' A cable has no harness extremity points of its own: each call returns a fresh empty
    ''' dictionary.
    ''' </summary>
    Public ReadOnly Property HarnessExtremityConnectionPoints() As VeltaNoDictionary Implements IVeltaNoRoutableElement.HarnessExtremityConnectionPoints
        Get
            Return New VeltaNoDictionary
        End Get
    End Property

    ''' <summary>
    ''' Derived length is the longest derived length among all sub-wires; for wire lengths 120, 95
    ''' and 300 it is 300, and a cable with no wires gives 0.
    ''' </summary>
    Public ReadOnly Property DerivedLength() As Integer
        Get
            Dim CurrentTopMostCable As VeltaNoCable = TopMostCable
            Dim ReturnedMaxLength As Integer = 0
            ' A negative value means not yet computed; ResetCashedValues and ResetLength put it
            ' back to -1.
            If _CashedDerivedLength < 0 Then
                _CashedDerivedLength = 0
                For Each CurrentWire As VeltaNoWire In AllSubWires.List
                    Dim CurrentWireDerivedLength As Integer = CurrentWire.DerivedLength
                    If CurrentWireDerivedLength > _CashedDerivedLength Then _CashedDerivedLength = CurrentWireDerivedLength
                Next
            End If
            Return _CashedDerivedLength
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the parent is not a cable, which is what stops the upward walks in TopMostCable
    ''' and IsSubCableOf.
    ''' </summary>
    Public ReadOnly Property ParentCable() As VeltaNoCable
        Get
            Return TryCast(Parent, VeltaNoCable)
        End Get
    End Property

    ''' <summary>
    ''' Gets whether current SubCable is routed through a harness.
    ''' </summary>
    Public ReadOnly Property IsRouted() As Boolean Implements IVeltaNoSubRoutedElement.IsRouted
        Get
            ' Uses the inclusive routing of the top-most cable, so any cable in a structure
            ' reports routed once the top cable or any wire anywhere in that structure is linked
            ' to a harness branch.
            If TopMostCable.RoutedThrough(False).Count > 0 Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' Get the top most cable of current cable structure.
    ''' </summary>
    Public ReadOnly Property TopMostCable() As VeltaNoCable
        Get
            ' Climbs through ParentCable until the parent is not a cable; for C3 inside C2 inside
            ' C1 inside a non-cable parent the result is C1, and a cable with no cable parent
            ' returns itself.
            Dim CurrentTopMostCable As VeltaNoCable = Me
            While True
                If CurrentTopMostCable.ParentCable IsNot Nothing Then
                    CurrentTopMostCable = CurrentTopMostCable.ParentCable
                Else
                    Exit While
                End If
            End While
            Return CurrentTopMostCable
        End Get
    End Property

    ''' <summary>
    ''' Boolean view of the "Twisted group" property; a missing class or definition reads as False
    ''' without caching anything, so the lookup is retried on every read.
    ''' </summary>
    Public Property TwistedGroup() As Boolean
        Get
            If _CashedTwistedGroupPropertyDefinition Is Nothing Then
                ' Returning before the definition is cached means the check runs again on the next
                ' read, picking up a class that is attached later.
                If [Class] Is Nothing Then Return False
                _CashedTwistedGroupPropertyDefinition = [Class]("Twisted group", True)
                If _CashedTwistedGroupPropertyDefinition Is Nothing Then Return False
                Dim YESNOoObjectType As String = _CashedTwistedGroupPropertyDefinition.GetValue(Me, True)
                ' Only cstVeltaNoTRUE reads as True; any other text is False.
                Select Case YESNOoObjectType
                    Case VeltaNoObject.cstVeltaNoTRUE
                        _CashedTwistedGroup = True
                    Case Else
                        _CashedTwistedGroup = False
                End Select
            End If
            Return _CashedTwistedGroup
        End Get
        Set(ByVal value As Boolean)
            ' Writes nothing when the value is unchanged, and silently does nothing when the class
            ' or the definition is missing.
            If TwistedGroup = value Then Exit Property
            If [Class] Is Nothing Then Exit Property
            _CashedTwistedGroupPropertyDefinition = [Class]("Twisted group", True)
            If _CashedTwistedGroupPropertyDefinition Is Nothing Then Exit Property
            Select Case value
                Case True
                    _CashedTwistedGroupPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True)
                Case Else
                    _CashedTwistedGroupPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True)
            End Select
            ' Clearing the definition makes the next read reload the written value.
            _CashedTwistedGroupPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets a list of all subcables for current cable.
    ''' </summary>
    Public ReadOnly Property AllSubCables(Optional ByVal AlreadyListedCables As VeltaNoDictionary = Nothing, Optional ByVal IncludeItself As Boolean = False) As VeltaNoDictionary
        Get
            ' The same dictionary is threaded through the recursion and returned, so all levels
            ' add into one collection.
            If AlreadyListedCables Is Nothing Then
                AlreadyListedCables = New VeltaNoDictionary
            End If
            ' The root call leaves IncludeItself False, so the caller is excluded while every
            ' descendant is included, since child calls pass True.
            If IncludeItself = True Then
                AlreadyListedCables.Add(Me, "")
            End If
            For Each CurrentChildCable As VeltaNoCable In ChildrenCables.List
                ' Depth-first, parent before its children: C1 with children C2 (holding C4) and C3
                ' yields C2, C4, C3.
                AlreadyListedCables = CurrentChildCable.AllSubCables(AlreadyListedCables, True)
            Next
            Return AlreadyListedCables
        End Get
    End Property

    ''' <summary>
    ''' Gets a list of all subwires for current cable.
    ''' </summary>
    Public ReadOnly Property AllSubWires(Optional ByVal AlreadyListedWires As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Get
            ' A single accumulator is shared by all recursive calls and returned at the end.
            If AlreadyListedWires Is Nothing Then
                AlreadyListedWires = New VeltaNoDictionary
            End If
            ' This cable's own wires are added before descending, so for C1 with wire W1 and child
            ' C2 with wire W2 the order is W1, W2.
            For Each CurrentWire As VeltaNoWire In ChildrenWires.List
                AlreadyListedWires.Add(CurrentWire, "")
            Next
            For Each CurrentChildCable As VeltaNoCable In ChildrenCables.List
                AlreadyListedWires = CurrentChildCable.AllSubWires(AlreadyListedWires)
            Next
            Return AlreadyListedWires
        End Get
    End Property

    ''' <summary>
    ''' Gets all linked cables indicator.
    ''' </summary>
    Public ReadOnly Property LinkedCableIndicators() As VeltaNoDictionary
        Get
            ' Filters linked work blocks down to cable indicators and caches the result; both
            ' ResetCashedValues and ResetCachedLinksAndObjects clear it.
            If _CashedLinkedCableIndicators Is Nothing Then
                _CashedLinkedCableIndicators = New VeltaNoDictionary
                For Each CurrentLinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                    Dim CurrentLinkedCableIndicator As VeltaNoCableIndicator = TryCast(CurrentLinkedWorkBlock, VeltaNoCableIndicator)
                    If CurrentLinkedCableIndicator IsNot Nothing Then
                        _CashedLinkedCableIndicators.Add(CurrentLinkedCableIndicator, "")
                    End If
                Next
            End If
            Return _CashedLinkedCableIndicators
        End Get
    End Property

    ''' <summary>
    ''' Integer view of the "Length" property; a missing class or definition reads as 0, and a value
    ''' that fails conversion to Integer is also cached as 0.
    ''' </summary>
    Public Property Length() As Integer
        Get
            If _CashedLengthPropertyDefinition Is Nothing Then
                If [Class] Is Nothing Then Return 0
                _CashedLengthPropertyDefinition = [Class]("Length", True)
                If _CashedLengthPropertyDefinition Is Nothing Then Return 0
                Try
                    ' The text is converted to Integer implicitly, so non-numeric text throws and
                    ' is caught just below.
                    _CashedLength = _CashedLengthPropertyDefinition.GetValue(Me, True)
                Catch EX As Exception
                    _CashedLength = 0
                End Try
            End If
            Return _CashedLength
        End Get
        Set(ByVal value As Integer)
            ' Unchanged values are skipped; any failure while writing is swallowed, leaving the
            ' stored value as it was.
            If Length = value Then Exit Property
            Try
                If [Class] Is Nothing Then Exit Property
                _CashedLengthPropertyDefinition = [Class]("Length", True)
                If _CashedLengthPropertyDefinition Is Nothing Then Exit Property
                ' Stored as text, then the definition is dropped so the next read reconverts it.
                _CashedLengthPropertyDefinition.SetValue(Me, value.ToString, True)
                _CashedLengthPropertyDefinition = Nothing
            Catch EX As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Dispatches cable-specific queries by name and passes anything else to the base class. Each
    ''' case compares against an upper-cased literal, so BaseQuery must already be upper case to
    ''' match.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "GetGraphicalRepresentations".ToUpper
                QueryResult.ResultList = GetGraphicalRepresentations()
            Case "GetWires".ToUpper
                QueryResult.ResultList = GetCableWires()
            ' "GetSource" matches but sets nothing, so the QueryResult comes back as it was passed
            ' in.
            Case "GetSource".ToUpper
            Case "GetRoutedThroughBranches".ToUpper
                QueryResult.ResultList = GetRoutedThroughBranches()
            Case "GetExtendedSubCableName".ToUpper
                QueryResult.SingleResult = GetExtendedSubCableName()
            Case "GetCableStructure".ToUpper
                QueryResult.ResultList = GetCableStructure()
            Case "GetTopMostCable".ToUpper
                QueryResult.ResultList = GetTopMostCable()
            Case Else
                ' Unmatched names are delegated to the base, whose returned result replaces the
                ' one passed in.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Wraps TopMostCable in a one-element list so it fits the query result list.
    ''' </summary>
    Private Function GetTopMostCable() As List(Of VeltaNoObject)
        Dim ReturnedList As New List(Of VeltaNoObject)
        ReturnedList.Add(TopMostCable)
        Return ReturnedList
    End Function

    ''' <summary>
    ''' Lists only the direct child work objects, not deeper descendants.
    ''' </summary>
    Private Function GetCableStructure() As List(Of VeltaNoObject)
        Dim ReturnedList As New List(Of VeltaNoObject)
        For Each CurrentChildWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            ReturnedList.Add(CurrentChildWorkObject)
        Next
        Return ReturnedList
    End Function

    ''' <summary>
    ''' Returns the inclusive routing, so branches reached through sub-wires are included.
    ''' </summary>
    Public Function GetRoutedThroughBranches() As List(Of VeltaNoObject)
        Dim ReturnedList As New List(Of VeltaNoObject)
        For Each CurrentRoutedThroughHarnessBranch As VeltaNoHarnessBranch In RoutedThrough(False).List
            ReturnedList.Add(CurrentRoutedThroughHarnessBranch)
        Next
        Return ReturnedList
    End Function

    ''' <summary>
    ''' Graphical representations are the associated connections first, followed by the linked work
    ''' blocks.
    ''' </summary>
    Public Overrides Function GetGraphicalRepresentations() As List(Of VeltaNoObject)
        Dim ReturnedList As New List(Of VeltaNoObject)
        For Each CurrentConnection As VeltaNoConnection In AssociatedConnections.List
            ReturnedList.Add(CurrentConnection)
        Next
        For Each CurrentLinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
            ReturnedList.Add(CurrentLinkedWorkBlock)
        Next
        Return ReturnedList
    End Function

    ''' <summary>
    ''' Copies the cached SubNets equipotentials into a list, in the work ID order SubNets produces.
    ''' </summary>
    Private Function GetSubNets() As List(Of VeltaNoObject)
        Dim ReturnedList As New List(Of VeltaNoObject)
        For Each CurrentEquipotential As VeltaNoEquipotential In SubNets.List
            ReturnedList.Add(CurrentEquipotential)
        Next
        Return ReturnedList
    End Function

    ''' <summary>
    ''' Resets cashed values
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' Only when the base reset succeeds are this class's caches cleared; otherwise False is
        ' returned and they are left as they were.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        _CashedSubNets = Nothing
        _SourceComponents = Nothing
        _DestinationComponents = Nothing
        ' Clearing a cached definition also makes the matching typed value be reread, because each
        ' getter reloads only while its definition field is Nothing.
        _CashedWireNumberingTypePropertyDefinition = Nothing
        _CashedFlipPropertyDefinition = Nothing
        _CashedRoutedThroughExclusive = Nothing
        _CashedRoutedThroughInclusive = Nothing
        _CashedRoutedThroughConnections = Nothing
        _CashedTwistedGroupPropertyDefinition = Nothing
        ' -1 is the not-computed marker that DerivedLength checks for.
        _CashedDerivedLength = -1
        _CashedLengthPropertyDefinition = Nothing

        _CashedLinkedCableIndicators = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Resets cached links and objects.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' Clears only the link-derived indicator list after the base reset; other caches are left
        ' to ResetCashedValues.
        If MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) = False Then Return False
        _CashedLinkedCableIndicators = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Delete current cable work object: related wires and connections.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' special action to delete associated connections, as some connections might be associated to the cable whereas the wire is linked to another cable
        ' (does apply for pins or cables migration using the command: Harness configuration tools/Move pins between cables)
        Dim AssociatedConnectionList As New VeltaNoDictionary
        ' Connections are gathered from the direct child wires before deletion, because once the
        ' base delete runs those wires no longer lead to them.
        For Each CurrentWire As VeltaNoWire In ChildrenWires.List
            For Each CurrentConnection As VeltaNoBaseObject In CurrentWire.AssociatedConnections.List
                AssociatedConnectionList.Add(CurrentConnection, "")
            Next
        Next
        ' The base delete removes this cable; the gathered connections then have their value and
        ' link caches reset so they stop reporting the deleted wires.
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        ' special action to reset cache values of connections
        For Each CurrentConnection As VeltaNoConnection In AssociatedConnectionList.List
            CurrentConnection.ResetCashedValues(False)
            CurrentConnection.ResetCachedLinksAndObjects()
        Next
    End Sub

    ''' <summary>
    ''' Returns the port at the source end of a wire: the first port connected to any of the wire's
    ''' connections whose grouping parent component is in SourceComponents. For example, with source
    ''' {A} and ports on A and B, the A port is returned.
    ''' </summary>
    Public Function GetWireSource(ByVal SourceWire As VeltaNoWire) As VeltaNoConnectionPort
        Try
            ' A wire with no associated connections has no ends to test.
            If SourceWire.AssociatedConnections.Count = 0 Then Return Nothing
            Dim AlreadyChoicelinkedObjectWorkObject As New VeltaNoDictionary
            For Each CurrentConnections As VeltaNoConnection In SourceWire.AssociatedConnections.List
                ' Ports from all of the wire's connections are merged into one dictionary before
                ' testing.
                For Each CurrentLinkedObjectWorksObject As VeltaNoConnectionPort In CurrentConnections.GetConnectedWorkObjectPorts(Nothing, True).List
                    AlreadyChoicelinkedObjectWorkObject.Add(CurrentLinkedObjectWorksObject, "")
                Next
            Next
            If AlreadyChoicelinkedObjectWorkObject Is Nothing OrElse AlreadyChoicelinkedObjectWorkObject.Count = 0 Then Return Nothing
            For Each CurrentPossibleSource As VeltaNoConnectionPort In AlreadyChoicelinkedObjectWorkObject.List
                Dim CurrentPossibleSourceWorkObject As VeltaNoWorkObject = CurrentPossibleSource.GetGroupingParentWorkObject
                If CurrentPossibleSourceWorkObject IsNot Nothing Then
                    ' Membership is tested by component ID against the lazily built
                    ' SourceComponents, so reading this can trigger the full source and
                    ' destination classification.
                    If SourceComponents.ContainsKey(CurrentPossibleSourceWorkObject.ID) Then
                        Return CurrentPossibleSource
                    End If
                End If
            Next
        Catch EX As Exception
            ' Any exception, including a Nothing SourceWire, yields Nothing, as does finding no
            ' source match.
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Exchanges which connections two wires of this cable structure are wired with, then refreshes
    ''' every affected cache. Both wires must sit under this top-most cable and be distinct;
    ''' otherwise nothing happens.
    ''' </summary>
    Public Sub SwapWires(ByVal Wire1 As VeltaNoWire, ByVal Wire2 As VeltaNoWire)
        Try
            If Wire1 Is Nothing OrElse Wire2 Is Nothing Then Exit Sub
            ' Both wires' parent cables must resolve to this very top-most cable, so wires of
            ' another structure are never touched.
            If Wire1.ParentCable.TopMostCable IsNot Me OrElse Wire2.ParentCable.TopMostCable IsNot Me Then Exit Sub
            If Wire1 Is Wire2 Then Exit Sub
            ' Each wire's "WiredWith" targets are captured before any unlinking, since unlinking
            ' would empty what is read.
            Dim Wire1LinkedConnectionsTo As VeltaNoDictionary = Wire1.LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "WiredWith")
            Dim Wire2LinkedConnectionsTo As VeltaNoDictionary = Wire2.LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "WiredWith")
            For Each CurrentWire1LinkedConnectionObject As VeltaNoConnection In Wire1LinkedConnectionsTo.List
                ' All links of both wires are removed first, so that relinking cannot find a
                ' connection still attached to its old wire.
                Wire1.UnlinkFrom(CurrentWire1LinkedConnectionObject, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
            Next
            For Each CurrentWire2LinkedConnectionObject As VeltaNoConnection In Wire2LinkedConnectionsTo.List
                Wire2.UnlinkFrom(CurrentWire2LinkedConnectionObject, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
            Next
            For Each CurrentWire1LinkedConnectionObject As VeltaNoConnection In Wire1LinkedConnectionsTo.List
                ' Relinking goes from the connection to the other wire, so Wire1's former
                ' connections now point at Wire2 and the reverse below.
                CurrentWire1LinkedConnectionObject.LinkWith(Wire2, "WiredWith")
                ' Every connection in the relinked connection's group has its caches reset,
                ' including child caches, because group members report wire data too.
                Dim CurrentConnectionGroup As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(CurrentWire1LinkedConnectionObject)
                For Each CurrentConnection As VeltaNoConnection In CurrentConnectionGroup.Connections
                    CurrentConnection.ResetCashedValues(True)
                Next
            Next
            For Each CurrentWire2LinkedConnectionObject As VeltaNoConnection In Wire2LinkedConnectionsTo.List
                CurrentWire2LinkedConnectionObject.LinkWith(Wire1, "WiredWith")
                Dim CurrentConnectionGroup As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(CurrentWire2LinkedConnectionObject)
                For Each CurrentConnection As VeltaNoConnection In CurrentConnectionGroup.Connections
                    CurrentConnection.ResetCashedValues(True)
                Next
            Next

            ' Linked work blocks of every cable in the whole top-most structure are reset, since
            ' any of them may display the swapped wires.
            For Each CurrentWork As VeltaNoWorkObject In Wire1.ParentCable.TopMostCable.AllWorkObjects.List
                Dim CurrentCable As VeltaNoCable = TryCast(CurrentWork, VeltaNoCable)
                If CurrentCable IsNot Nothing Then
                    For Each CurrentWorkBlock As VeltaNoWorkBlock In CurrentCable.LinkedWorkBlocks.List
                        CurrentWorkBlock.ResetCashedValues(False)
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks if object can be pasted to the object provided as an argument.
    ''' </summary>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As VeltaNoObject.AllowAsChildStatuses
        ' Non-work-object targets are left to the base rules; work objects whose class is under
        ' "Project", "System" or "Graphical grouping" accept a cable, and any other work object
        ' also falls back to the base rules.
        Dim MyObjectToPasteOn As VeltaNoWorkObject = TryCast(ObjectToPasteOn, VeltaNoWorkObject)
        Select Case Nothing Is MyObjectToPasteOn
            Case True
                Return MyBase.CanPasteOn(ObjectToPasteOn)
            Case Else
                Select Case MyObjectToPasteOn.Class.IsSubClassOf("Project")
                    Case True
                        Return VeltaNoObject.AllowAsChildStatuses.Allow
                    Case Else
                        Select Case MyObjectToPasteOn.Class.IsSubClassOf("System")
                            Case True
                                Return VeltaNoObject.AllowAsChildStatuses.Allow
                            Case Else
                                Select Case MyObjectToPasteOn.Class.IsSubClassOf("Graphical grouping")
                                    Case True
                                        Return VeltaNoObject.AllowAsChildStatuses.Allow
                                    Case Else
                                        Return MyBase.CanPasteOn(ObjectToPasteOn)
                                End Select
                        End Select
                End Select
        End Select
    End Function

    ''' <summary>
    ''' When a property definition changes, any cached definition that is that same instance is
    ''' dropped, so the next read of the matching property reloads it.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Comparison is by reference, so only the exact definition object passed in is
        ' invalidated.
        If _CashedWireNumberingTypePropertyDefinition Is ReferencePropertyDefinition Then _CashedWireNumberingTypePropertyDefinition = Nothing
        If _CashedFlipPropertyDefinition Is ReferencePropertyDefinition Then _CashedFlipPropertyDefinition = Nothing
        If _CashedListOfValuesForWireNumberingPropertyDefinition Is ReferencePropertyDefinition Then _CashedListOfValuesForWireNumberingPropertyDefinition = Nothing
        If _CashedTwistedGroupPropertyDefinition Is ReferencePropertyDefinition Then _CashedTwistedGroupPropertyDefinition = Nothing
        If _CashedLengthPropertyDefinition Is ReferencePropertyDefinition Then _CashedLengthPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Renumbers this cable's direct wires in the order of their connections' graphical positions.
    ''' </summary>
    Public Overrides Sub RenumberStructure(Optional ByVal RenumberStageName As String = Nothing)
        Dim ConnectionsList As New List(Of VeltaNoConnection)
        For Each CurrentChildWire As VeltaNoWire In ChildrenWires.List
            ' Connections are gathered from the direct child wires only.
            For Each CurrentAssociatedConnection As VeltaNoConnection In CurrentChildWire.AssociatedConnections.List
                ConnectionsList.Add(CurrentAssociatedConnection)
            Next
        Next
        ' checking connections listed in the cable
        Dim SortedConnections As VeltaNoDictionary = VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(ConnectionsList)
        ' For each connection in sorted order, only wires whose parent cable is this cable are
        ' renumbered; a wire linked to several connections gets Renumber called once for each of
        ' them.
        For Each CurrentConnection As VeltaNoConnection In SortedConnections.List
            For Each CurrentWire As VeltaNoWire In CurrentConnection.AssociatedWires().List
                If CurrentWire.ParentCable IsNot Nothing AndAlso CurrentWire.ParentCable Is Me Then
                    CurrentWire.Renumber(Nothing, Nothing)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets or creates the MenuAndRibbonTemplate for current command.
    ''' </summary>
    ''' <param name="UIMenuAndRibbonTemplate ">Current RibbonTemplate instance.</param>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ' declaring UIMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        ' getting template for current command
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        ' renumbering commands section:
        ' getting "Renumbering process" tab (it should be there)
        Dim CurrentRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
        ' One large item per column for the "Renumbering process" tab.
        CurrentRibbonTab.MaxLargeItemsPerColumn = 1
        ' Getting "Cable wire renumbering" section
        Dim CurrentRibbonSection As VeltaNoRibbonTabSection = CurrentRibbonTab.GetOrCreateSection("Cable wire renumbering")
        ' creating "Renumber cable wires" command
        Dim NewRibbonItem As VeltaNoRibbonItem = CurrentRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRenumberCableWires, VeltaNoRibbonItem.Sizes.Large, "Renumber cable wires", Me, cstRenumberCableWires)

        ' update cabling section
        ' getting "Home" tab (it should be there)
        CurrentRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        ' Getting "Process functions" section
        CurrentRibbonSection = CurrentRibbonTab.GetOrCreateSection("Process functions")
        ' creating "Update cabling" command
        Dim UpdateCablingRibbonItem As VeltaNoRibbonItem = CurrentRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ProcessCabling", VeltaNoRibbonItem.Sizes.Large, "Update cabling", Me, cstUpdateCabling, True)
        ' creating "Flip cable" command
        Dim FlipCableRibbonItem As VeltaNoRibbonItem = CurrentRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstFlipCable, VeltaNoRibbonItem.Sizes.Large, "Flip cabling", Me, cstFlipCable, True)
        ' The flip item is shown active only while Flip is True, so the ribbon mirrors the current
        ' state; RaiseEvent_ObjectValueChanged calls SetRibbon when Flip changes so this is
        ' rebuilt.
        If Flip Then FlipCableRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active

        ' returning template
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Executes function call linked to a ribbon/menu item.
    ''' </summary>
    ''' <param name="RibbonItem">Current ribbon item linked to the fucntion to be executed.</param>
    ''' <param name="MultiItems">Defines if is called form multiselect.</param>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' Each command is bracketed by InitialiseUserFunctionCall and CloseUserFunctionCall; when
        ' initialisation returns False the command exits without running and without closing.
        Select Case RibbonItem.FunctionCall
            Case cstRenumberCableWires
                If InitialiseUserFunctionCall(cstRenumberCableWires) = False Then Exit Sub
                RenumberStructure()
                CloseUserFunctionCall(cstRenumberCableWires)
            Case cstUpdateCabling ' case command for updating shunts for each connection
                If InitialiseUserFunctionCall(cstUpdateCabling) = False Then Exit Sub
                UpdateCablingV2()
                CloseUserFunctionCall(cstUpdateCabling)
            Case cstFlipCable
                If InitialiseUserFunctionCall(cstFlipCable) = False Then Exit Sub
                ' Toggling through the property writes the value and raises value-changed on every
                ' sub-wire.
                Flip = Not Flip
                CloseUserFunctionCall(cstFlipCable, True)
            Case "RouteThroughHarness"
                ' Route through harness passes True to both the initialise and the close calls.
                If InitialiseUserFunctionCall("RouteThroughHarness", True) = False Then Exit Sub
                RouteThroughHarness()
                CloseUserFunctionCall("RouteThroughHarness", True)
            Case Else
                ' Any other function call is handled by the base class.
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' Transfers selected wires into the new twisted group if the group has been transfered.
    ''' </summary>
    Public Sub TransferInTwistedGroup(ByVal SelectedWires As VeltaNoDictionary)
        ' Moves at least two selected wires that belong directly to this cable into a new "Twisted
        ' group" child cable, using cut and paste so the moved wires keep their work IDs.
        If SelectedWires Is Nothing OrElse SelectedWires.Count < 2 Then Exit Sub
        ' A cable that is already a twisted group does not create a nested one.
        If TwistedGroup = True Then Exit Sub
        Dim WireList As New VeltaNoDictionary
        For Each CurrentBaseObject As VeltaNoBaseObject In SelectedWires.List
            Dim CurrentWire As VeltaNoWire = TryCast(CurrentBaseObject, VeltaNoWire)
            ' Only wires whose parent cable is exactly this cable qualify; for a selection of W1
            ' and W2 from this cable plus X from another cable, the list is {W1, W2}.
            If CurrentWire IsNot Nothing AndAlso CurrentWire.ParentCable IsNot Nothing Then
                If CurrentWire.ParentCable Is Me Then WireList.Add(CurrentWire, "")
            End If
        Next
        ' Fewer than two qualifying wires leaves everything unchanged.
        If WireList.Count < 2 Then Exit Sub
        ' The new cable is created under this cable with class "Twisted group"; if the result is
        ' not a cable nothing is moved.
        Dim NewCable As VeltaNoCable = TryCast(VeltaNoCable.CreateNewEquipotential(Me, , "Twisted group"), VeltaNoCable)
        If NewCable Is Nothing Then Exit Sub
        ' The clipboard is emptied first so the paste below brings in only the wires cut here.
        Session.ClipBoard.Clear()
        Dim WireIDFrozenList As New HashSet(Of VeltaNoWire)
        For Each CurrentWire As VeltaNoWire In WireList.List
            ' Records the wires that were not frozen, so only those are unfrozen again after the
            ' move.
            If CurrentWire.WorkIDFrozen = False Then
                If WireIDFrozenList.Contains(CurrentWire) = False Then WireIDFrozenList.Add(CurrentWire)
            End If
            ' Freezing the work ID before the cut keeps each wire's ID through cut and paste.
            CurrentWire.WorkIDFrozen = True
            CurrentWire.Cut(False, True)
        Next
        ' One paste moves all cut wires into the new twisted-group cable.
        NewCable.Paste()
        For Each CurrentWire As VeltaNoWire In WireIDFrozenList
            CurrentWire.WorkIDFrozen = False
        Next
        ' Linked work blocks are reset, including child caches, so they reflect the new cable
        ' structure.
        For Each CurrentLinkedCableMountingJunctions As VeltaNoWorkBlock In LinkedWorkBlocks.List
            CurrentLinkedCableMountingJunctions.ResetCashedValues(True)
        Next
    End Sub

    ''' <summary>
    ''' Updates properties linked to "Cable composition" automatically
    ''' </summary>
    Public Sub UpdateCablingV2()
        ' #############################################################################################################################################################################
        ' ##################################################################################### 1/ update shunt contacts ##############################################################
        ' #############################################################################################################################################################################
        Dim LinkedCableIndicatorOPRsList As New VeltaNoDictionary
        ' Phase one: each indicator's top-level graphical object is collected into a dictionary,
        ' then each collected object updates its cabling indicator over connections.
        For Each CurrentLinkedCableIndicator As VeltaNoCableIndicator In LinkedCableIndicators.List
            LinkedCableIndicatorOPRsList.Add(CurrentLinkedCableIndicator.TopLevelParentGraphicalObject, "")
        Next
        For Each CurrentLinkedCableIndicatorParentGraphicalObject As VeltaNoGraphicalObject In LinkedCableIndicatorOPRsList.List
            CurrentLinkedCableIndicatorParentGraphicalObject.UpdateCablingindicatorOverConnections()
        Next

        ' #############################################################################################################################################################################
        ' ##################################################################################### 2/ update wire links ##################################################################
        ' #############################################################################################################################################################################
        ' unlink connections from wires that should not stay linked as long as cable indicator bars are not taken into account
        Dim LinkedConnectionsOfCurrentCableAndSubCableStructure As New VeltaNoDictionary
        ' Phase two: gathers every connection that any sub-wire at any depth is wired with.
        For Each CurrentWire As VeltaNoWire In AllSubWires.List
            For Each CurrentLinkedConnection As VeltaNoConnection In CurrentWire.LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "WiredWith").List
                LinkedConnectionsOfCurrentCableAndSubCableStructure.Add(CurrentLinkedConnection, "")
            Next
        Next
        ' Connections are processed in global graphical position order, so unlinking follows the
        ' drawing layout.
        LinkedConnectionsOfCurrentCableAndSubCableStructure = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(LinkedConnectionsOfCurrentCableAndSubCableStructure)
        For Each CurrentLinkedConnection As VeltaNoConnection In LinkedConnectionsOfCurrentCableAndSubCableStructure.List
            ' For each connection, every wire linked to it is tested and unlinked when
            ' ShouldLinkToConnectionRemain returns False, including wires from outside this
            ' structure, which that test keeps.
            For Each CurrentWire As VeltaNoWire In CurrentLinkedConnection.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "WiredWith").List
                If ShouldLinkToConnectionRemain(CurrentLinkedConnection, CurrentWire) = False Then
                    CurrentWire.UnlinkFrom(CurrentLinkedConnection, VeltaNoRelationalLink.LinkDirections.TO, "WiredWith", True)
                End If
            Next
        Next
        ' Indicators rebuild their wires only after the stale links are removed.
        For Each CurrentLinkedCableIndicator As VeltaNoCableIndicator In LinkedCableIndicators.List
            CurrentLinkedCableIndicator.UpdateWires()
        Next

        ' relink connections as long as all cable indicators will alwqays be taken into account
        ' updating wire links
        Dim ConnectionsAlreadyRelinked As New VeltaNoDictionary
        ' The returned dictionary is passed to the next call, so every connection shares one
        ' record of what has already been relinked.
        For Each CurrentConnection As VeltaNoConnection In AssociatedConnections.List
            ConnectionsAlreadyRelinked = CurrentConnection.UpdateWires(ConnectionsAlreadyRelinked)
        Next

        ' resetting cache values of parent graphical objects of each connection
        For Each CurrentConnection As VeltaNoConnection In AssociatedConnections.List
            ' Top-level parent graphical objects of the associated connections are reset so they
            ' redraw with the new links.
            CurrentConnection.TopLevelParentGraphicalObject.ResetCashedValues(True)
        Next

        ' #############################################################################################################################################################################
        ' ##################################################################################### 3/ set up all wire links ##############################################################
        ' #############################################################################################################################################################################
        Dim TempWiresListOfList As New List(Of VeltaNoDictionary)
        ' Phase three: a wire whose associated connection set equals that of an earlier wire is
        ' treated as a duplicate; for W1 {C1, C2}, W2 {C1, C2} and W3 {C3}, W2 is the duplicate
        ' and W1 is kept.
        Dim DuplicatedWiresList As New VeltaNoDictionary
        For Each CurrentWire As VeltaNoWire In AllSubWires.List
            For Each CurrentTempWiresList As VeltaNoDictionary In TempWiresListOfList
                If CurrentTempWiresList.HasSameElementsListed(CurrentWire.AssociatedConnections) = True Then
                    ' case wire was duplicated
                    DuplicatedWiresList.Add(CurrentWire, "")
                End If
            Next
            ' The current wire's set is recorded only after comparing, so each wire is compared
            ' only with wires that came before it.
            TempWiresListOfList.Add(CurrentWire.AssociatedConnections)
        Next
        For Each CurrentDuplicatedWire As VeltaNoWire In DuplicatedWiresList.List
            ' Iterates a new dictionary built from LinkedConnections rather than the live
            ' collection that UnlinkFrom changes, and removes every "WiredWith" link of the
            ' duplicate.
            Dim CurrentAssociatedConnections As New VeltaNoDictionary(CurrentDuplicatedWire.LinkedConnections)
            For Each CurrentLinkedConnection As VeltaNoConnection In CurrentAssociatedConnections.List
                CurrentDuplicatedWire.UnlinkFrom(CurrentLinkedConnection, VeltaNoRelationalLink.LinkDirections.TO, "WiredWith", True)
            Next
        Next

        ' One set is passed as AlreadyResetObjects to every indicator's reset, so all these calls
        ' share a single record.
        Dim AlreadySetWires As New HashSet(Of String)
        For Each CurrentLinkedCableIndicator As VeltaNoCableIndicator In LinkedCableIndicators.List
            CurrentLinkedCableIndicator.TopLevelParentGraphicalObject.ResetCashedValues(True, AlreadySetWires)
        Next
    End Sub

    ''' <summary>
    ''' Decides whether a wire should stay linked to a connection during UpdateCablingV2. A Nothing
    ''' connection is never kept; wires of another cable structure are kept; under a cable
    ''' representation block, the link is kept only when the represented cable is this cable or one
    ''' of its sub-cables; otherwise the connection's own coherence check with its linked MCJ
    ''' decides.
    ''' </summary>
    Private Function ShouldLinkToConnectionRemain(ByVal LinkedConnection As VeltaNoConnection, ByVal LinkedWire As VeltaNoWire) As Boolean
        Select Case Nothing Is LinkedConnection
            Case True
                Return False
            Case Else
                ' A wire whose parent cable is not inside this cable is left as it is, since this
                ' cable does not manage it.
                Select Case Not LinkedWire.ParentCable.IsSubCableOf(Me)
                    Case True
                        Return True
                    Case Else
                        Select Case Nothing IsNot LinkedConnection.UnderCableRepresentationBlock AndAlso LinkedConnection.UnderCableRepresentationBlock.RepresentedCable IsNot Nothing
                            Case True
                                ' When the represented cable belongs to another structure, control
                                ' falls through to the Return False after the inner Select.
                                If LinkedConnection.UnderCableRepresentationBlock.RepresentedCable.IsSubCableOf(Me) Then Return True
                            Case Else
                                Return LinkedConnection.IsWireLinkCoherentWithLinkedMCJ(LinkedWire)
                        End Select
                        Return False
                End Select
        End Select
    End Function

    ''' <summary>
    ''' True when SourceCable is this cable or one of its ancestors reached through ParentCable: for
    ''' C3 inside C2 inside C1, C3.IsSubCableOf(C1) is True, C1.IsSubCableOf(C3) is False, and a
    ''' cable counts as a sub-cable of itself.
    ''' </summary>
    Public Function IsSubCableOf(ByVal SourceCable As VeltaNoCable) As Boolean
        Dim CurrentParentCable As VeltaNoCable = Me
        While True
            Select Case True
                Case CurrentParentCable Is SourceCable
                    Return True
                Case CurrentParentCable Is Nothing
                    Return False
                Case Else
                    CurrentParentCable = CurrentParentCable.ParentCable
            End Select
        End While
    End Function

    ''' <summary>
    ''' Assigns an imported object from catalogue and creates it.
    ''' </summary>
    Public Overrides Sub AssignFromCatalogue(Optional ByVal CurrentCatalogueItem As VeltaNoWorkObject = Nothing)
        ' UpdateCabling is True only when no item is passed in, which is the interactive path; it
        ' is passed to the replacement and also triggers the closing user function call at the
        ' end.
        Dim UpdateCabling As Boolean = False
        If CurrentCatalogueItem Is Nothing Then UpdateCabling = True
        ' Without a parent work object there is nothing to replace this cable under, so the user
        ' is told and nothing changes.
        If ParentWorkObject Is Nothing Then
            Session.ActiveUI.ShowMessage("You can not assign catalogue item to an element you are currently working on.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If CurrentCatalogueItem Is Nothing Then
            ' The interactive path opens the class catalogue in an explorer using its "Show
            ' content" query and takes the first returned object.
            Dim ShowContentFunctionCall As VeltaNoExplorerQuery = [Class].Catalogue.ExplorerQueries.Item("Show content")
            Dim ReturnedList As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer([Class].Catalogue, VeltaNoInterfaces.VeltaNoViewSetups.CatalogueTabSetup, VeltaNoInterfaces.TreeViewSetups.ExplorerTreeView, , ShowContentFunctionCall, True, , , , False)
            If ReturnedList Is Nothing OrElse ReturnedList.Count = 0 Then Exit Sub
            Dim ReturnedItem As VeltaNoWorkObject = TryCast(ReturnedList.Item(0), VeltaNoWorkObject)
            If ReturnedItem Is Nothing Then
                Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' The chosen item must belong to this cable's class or a subclass of it.
            If Not ReturnedItem.Class.IsSubClassOf([Class].Name) Then
                Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            CurrentCatalogueItem = ReturnedItem
        End If

        Dim CastedCatalogueItem As VeltaNoCable = TryCast(CurrentCatalogueItem, VeltaNoCable)
        If CastedCatalogueItem Is Nothing Then Exit Sub

        ' The catalogue cable must have at least as many wires as this one; a four-wire cable
        ' cannot be replaced by a three-wire catalogue cable.
        If CastedCatalogueItem.GetAllWires.Count < GetAllWires.Count Then
            Session.ShowMessage("The selected cable does not have enough wires.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The parent swaps this cable for the catalogue item, and cabling is then rebuilt on the
        ' object that replaced it.
        Dim ReturnedFinalObject As VeltaNoCable = TryCast(ParentWorkObject.ReplaceChildWithCatalogueItem(Me, CurrentCatalogueItem, , UpdateCabling), VeltaNoCable)
        If ReturnedFinalObject IsNot Nothing Then ReturnedFinalObject.UpdateCablingV2()
        If UpdateCabling = True Then Session.CloseUserFunctionCall(cstAssignFromCatalogue)
    End Sub

    ''' <summary>
    ''' Returns this cable's direct wires that are free or that sit on a connection under the cable
    ''' indicator. For the set {C5}, a wire with no connections and a wire on C5 are returned, while
    ''' a wire only on C7 is not.
    ''' </summary>
    Public Function GetAvailableWires(Optional ByVal ConnectionsUnderCableIndicator As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Dim ReturnedWiresList As New VeltaNoDictionary
        ' A Nothing set is treated as empty, so only unconnected wires are returned.
        If ConnectionsUnderCableIndicator Is Nothing Then ConnectionsUnderCableIndicator = New VeltaNoDictionary
        For Each CurrentWire As VeltaNoWire In ChildrenWires.List
            Select Case True
                Case CurrentWire.AssociatedConnections.Count = 0
                    ReturnedWiresList.Add(CurrentWire, "")
                Case Else
                    For Each CurrentConnection As VeltaNoConnection In CurrentWire.AssociatedConnections.List
                        ' Connections are matched by ID.
                        If ConnectionsUnderCableIndicator.ContainsKey(CurrentConnection.ID) Then
                            ReturnedWiresList.Add(CurrentWire, "")
                        End If
                    Next
            End Select
        Next
        Return ReturnedWiresList
    End Function

    ''' <summary>
    ''' Reuses the first direct child wire of class "Shield" that has no connections; when none
    ''' exists, a new "Shield" wire is created under this cable with the given connection.
    ''' </summary>
    Public Function GetOrCreateAvailableShieldWire(Optional ByVal ConnectionToImplement As VeltaNoConnection = Nothing) As VeltaNoWire
        For Each CurrentChildWire As VeltaNoWire In ChildrenWires.List
            If CurrentChildWire.Class.IsSubClassOf("Shield") AndAlso CurrentChildWire.AssociatedConnections.Count = 0 Then
                Return (CurrentChildWire)
            End If
        Next
        ' case there is no available shield to implement into
        Return New VeltaNoWire(Me, "Shield", ConnectionToImplement)
    End Function

    ''' <summary>
    ''' Creates the linked entity once the work object has been pasted on.
    ''' </summary>
    ''' <param name="PastedObjects">List of objects that have been pasted.</param>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        ' No cable-specific work happens after paste; the base handles it.
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub

    ''' <summary>
    ''' Gets the sheet number where current object is located.
    ''' </summary>
    Public Overrides Function GetSheetNumber(ByVal QueryParameters As VeltaNoQueryParameters) As String
        ' Returns the number of the sheet holding the first navigation object, in global graphical
        ' order, that has a parent sheet; falls back to the base when there are none or on error.
        Try
            If NavigationObjects.Count > 0 Then
                Dim NavConnectionList As New VeltaNoDictionary
                ' Every navigation object is cast to VeltaNoGraphicalElement. One that is not
                ' makes the loop throw, and the catch returns the base result.
                For Each CurrentNav As VeltaNoGraphicalElement In NavigationObjects.List
                    NavConnectionList.Add(CurrentNav, "")
                Next
                ' Sorting by global position makes the chosen sheet the one of the first
                ' positioned element rather than the first one listed.
                Dim SortedConnetionList As VeltaNoDictionary = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(NavConnectionList)
                For Each CurrentSortedConnection As VeltaNoGraphicalElement In SortedConnetionList.List
                    If CurrentSortedConnection.ParentSheet(True) IsNot Nothing Then
                        Return CurrentSortedConnection.ParentSheet(True).Number
                    End If
                Next
            End If
            Return MyBase.GetSheetNumber(QueryParameters)
        Catch EX As Exception
            Return MyBase.GetSheetNumber(QueryParameters)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether CurrentComponent1 belongs on the source side given existing source and
    ''' destination sets. Known component IDs are checked first, then shared LocatedIn parents; when
    ''' neither helps the answer is True. For example, with sources {A} and a call of (B, A), A is
    ''' found as a source, so the result is False and B belongs on the destination side.
    ''' </summary>
    Private Shared Function ShouldBeSourceComponent(ByVal CurrentComponent1 As VeltaNoWorkObject, ByVal CurrentComponent2 As VeltaNoWorkObject, ByVal ExistingSourceComponents As VeltaNoDictionary, ByVal ExistingDestinationComponents As VeltaNoDictionary) As Boolean
        Try
            ' The same component on both ends reads as source; a Nothing on either end reads as
            ' not source.
            If CurrentComponent1 Is CurrentComponent2 Then Return True
            If CurrentComponent1 Is Nothing OrElse CurrentComponent2 Is Nothing Then Return False
            If ExistingSourceComponents Is Nothing Then ExistingSourceComponents = New VeltaNoDictionary
            If ExistingDestinationComponents Is Nothing Then ExistingDestinationComponents = New VeltaNoDictionary
            Dim ConnectionAndParentComponent As VeltaNoWorkObject = CurrentComponent1
            Dim IsConnectionAndParentFound As Boolean = False
            Dim ShouldBeSource As Boolean
            While True
                ' First pass: test CurrentComponent1's ID against the existing sets, then
                ' CurrentComponent2's, and stop at the first hit.
                If ExistingSourceComponents.ContainsKey(ConnectionAndParentComponent.ID) Then
                    ShouldBeSource = True
                    IsConnectionAndParentFound = True
                    Exit While
                ElseIf ExistingDestinationComponents.ContainsKey(ConnectionAndParentComponent.ID) Then
                    ShouldBeSource = False
                    IsConnectionAndParentFound = True
                    Exit While
                Else
                    If ConnectionAndParentComponent Is CurrentComponent1 Then
                        If CurrentComponent1 Is CurrentComponent2 Then
                            Exit While
                        Else
                            ConnectionAndParentComponent = CurrentComponent2
                        End If
                    Else
                        Exit While
                    End If
                End If
            End While
            ' Second pass, only when neither ID is known: a component whose LocatedIn matches that
            ' of an existing source or destination takes that side, trying CurrentComponent1
            ' before CurrentComponent2.
            If IsConnectionAndParentFound = False Then
                ConnectionAndParentComponent = CurrentComponent1
                While True
                    For Each CurrentFromComponent As VeltaNoWorkObject In ExistingSourceComponents.List
                        If CurrentFromComponent.LocatedIn Is ConnectionAndParentComponent.LocatedIn Then
                            ShouldBeSource = True
                            IsConnectionAndParentFound = True
                            GoTo EndLoopsMark
                        End If
                    Next
                    For Each CurrentToComponent As VeltaNoWorkObject In ExistingDestinationComponents.List
                        If CurrentToComponent.LocatedIn Is ConnectionAndParentComponent.LocatedIn Then
                            ShouldBeSource = False
                            IsConnectionAndParentFound = True
                            GoTo EndLoopsMark
                        End If
                    Next
                    If ConnectionAndParentComponent Is CurrentComponent1 Then
                        ConnectionAndParentComponent = CurrentComponent2
                    Else
                        Exit While
                    End If
                End While
EndLoopsMark:
            End If
            ' A hit found on CurrentComponent2 is inverted, since the two ends lie on opposite
            ' sides.
            If IsConnectionAndParentFound Then
                Select Case True
                    Case ConnectionAndParentComponent Is CurrentComponent1
                        Return ShouldBeSource
                    Case Else
                        Return Not ShouldBeSource
                End Select
            End If
        Catch EX As Exception
            ' Errors and the no-evidence case both default to source.
            Return True
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Routes current cables structure through connected harness.
    ''' </summary>
    Public Sub RouteThroughHarness()
        ' A viewer status above zero for this command blocks routing.
        If Session.GetViewerStatusForFunctionCall("RouteThroughHarness", False) > 0 Then Exit Sub
        ' collecting connections related with through harness branch object to determine connected object
        Dim HarnessRouteDictionary As New Dictionary(Of VeltaNoWire, VeltaNoDictionary)
        For Each CurrentSubWire As VeltaNoWire In AllSubWires.List
            ' Each sub-wire's own candidate harness route connections are gathered first.
            HarnessRouteDictionary.Add(CurrentSubWire, CurrentSubWire.GetHarnessRouteConnections)
        Next
        ' getting connections common for all wire, so route must be done through that connection
        Dim HarnessRouteConnections As New VeltaNoDictionary
        ' Keeps only the branches common to every wire that has candidates. The first non-empty
        ' set seeds the result and later sets remove missing branches: W1 {B1, B2, B3}, W2 {B2,
        ' B3} and W3 {B3, B4} leave {B3}. Wires with a Nothing or empty set do not narrow it.
        For Each CurrentHarnessRouteDictionary As VeltaNoDictionary In HarnessRouteDictionary.Values
            If CurrentHarnessRouteDictionary IsNot Nothing AndAlso CurrentHarnessRouteDictionary.Count > 0 Then
                If HarnessRouteConnections.Count = 0 Then
                    HarnessRouteConnections = New VeltaNoDictionary(CurrentHarnessRouteDictionary)
                Else
                    Dim TempCompatibleHarnessBranchList As New VeltaNoDictionary
                    ' Walks backwards so removing an entry does not shift the indices still to be
                    ' visited.
                    For I As Integer = HarnessRouteConnections.Count - 1 To 0 Step -1
                        Dim CurrentHarnessBranch As VeltaNoHarnessBranch = TryCast(HarnessRouteConnections.List.Item(I), VeltaNoHarnessBranch)
                        ' Only harness branch entries can be removed; entries of other types stay
                        ' in the common set.
                        If CurrentHarnessBranch IsNot Nothing Then
                            If CurrentHarnessRouteDictionary.ContainsKey(CurrentHarnessBranch.ID) = False Then
                                HarnessRouteConnections.Remove(CurrentHarnessBranch)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' unlink incompatible harness branch
        Dim CurrentHarnessBranchList As New VeltaNoDictionary(RoutedThrough(True))
        For I As Integer = CurrentHarnessBranchList.Count - 1 To 0 Step -1
            Dim CurrentHarnessBranch As VeltaNoHarnessBranch = TryCast(CurrentHarnessBranchList.List.Item(I), VeltaNoHarnessBranch)
            If CurrentHarnessBranch IsNot Nothing Then
                ' Branches the cable is linked to but that are not common to all wires are
                ' unlinked.
                If HarnessRouteConnections.ContainsKey(CurrentHarnessBranch.ID) = False Then
                    UnlinkFrom(CurrentHarnessBranch, VeltaNoRelationalLink.LinkDirections.FROM, "RoutedThrough", True)
                End If
            End If
        Next

        ' Common branches the cable is not yet linked to are linked with "RoutedThrough".
        For Each CurrentHarnessBranch As VeltaNoHarnessBranch In HarnessRouteConnections.List
            If Me.RoutedThrough(True).ContainsKey(CurrentHarnessBranch.ID) = False Then
                LinkWith(CurrentHarnessBranch, "RoutedThrough")
            End If
        Next
        ' linking wire to the newly identified connection
        For Each KeyValues As KeyValuePair(Of VeltaNoWire, VeltaNoDictionary) In HarnessRouteDictionary
            KeyValues.Key.RouteTroughSpecificHarnessRoute(KeyValues.Value, HarnessRouteConnections)
        Next
    End Sub

    ''' <summary>
    ''' Builds a "/"-separated path of IDs from just below the top-most cable down to this one; the
    ''' top-most cable itself is left out and returns an empty string. For top T holding C1 holding
    ''' C2, C2 yields "C1/C2".
    ''' </summary>
    Private Function GetExtendedSubCableName() As String
        ' case current cable is the TopMostCable cable
        If TopMostCable Is Me Then Return "" ' method searched for displaying current sub object name is empty
        ' case current cable is not the TopMostCable cable: iterating threw parent cables until reaching TopMostCable cable
        Dim CumulatedStringForUnderscore As String = ID(False)
        Dim ParentCable As VeltaNoCable = Me
        Try
            While True
                ' Each step prepends the next parent's ID until the parent is the top-most cable
                ' or not a cable.
                ParentCable = ParentCable.ParentCable
                If ParentCable IsNot Nothing AndAlso ParentCable IsNot TopMostCable Then
                    CumulatedStringForUnderscore = String.Concat(ParentCable.ID(False), "/", CumulatedStringForUnderscore)
                Else
                    Exit While
                End If
            End While
        Catch ex As Exception
        End Try
        Return CumulatedStringForUnderscore
    End Function

    ''' <summary>
    ''' Gets all wires (leaf cable structure) of cable work object
    ''' </summary>
    ''' <returns>Returns the list of added wires.</returns>
    Public Overrides Function GetAllWires() As List(Of VeltaNoObject)
        ' Collects this cable's direct wires, then the direct wires of every cable GetAllCables
        ' returns.
        Dim ReturnWireList As New List(Of VeltaNoObject)
        For Each CurrentWire As VeltaNoWire In ChildrenWires.List
            ReturnWireList.Add(CurrentWire)
        Next
        For Each CurrentCable As VeltaNoCable In GetAllCables()
            For Each CurrentWire As VeltaNoWire In CurrentCable.ChildrenWires.List
                ReturnWireList.Add(CurrentWire)
            Next
        Next
        Return ReturnWireList
    End Function

    ''' <summary>
    ''' Gets and available compatible wire for a specific connection.
    ''' </summary>
    Public Function GetAvailableCompatibleWire(ByVal ConnectionToImplementIn As VeltaNoConnection) As VeltaNoWire
        ' Returns the first unconnected wire the connection can use. When the connection is a
        ' shield, only a shield wire qualifies; otherwise the first unconnected wire is returned,
        ' whether or not it is a shield.
        Dim TryToFindASingleShieldWire As Boolean = True, ShouldBeShield As Boolean = False
        If ConnectionToImplementIn IsNot Nothing AndAlso ConnectionToImplementIn.IsShield Then ShouldBeShield = True

        For Each CurrentWire As VeltaNoWire In GetAllWires()
            Select Case CurrentWire.AssociatedConnections.Count = 0
                Case True
                    ' With TryToFindASingleShieldWire fixed at True, this branch is taken only for
                    ' shield connections, so a non-shield unconnected wire is skipped there.
                    Select Case ShouldBeShield = TryToFindASingleShieldWire
                        Case True
                            ' case the found wire is a shield (or assigning shield to a wire that shouldb e assigned to a signal wire)
                            If CurrentWire.IsShield Then Return CurrentWire
                        Case Else
                            Return CurrentWire
                    End Select
            End Select
        Next
        ' Nothing when no wire qualifies.
        Return Nothing
    End Function

    ''' <summary>
    ''' Scales Length by the share of this cable's connection length inside the given connections.
    ''' If every associated connection is in the set, or the cable has none, the full Length is
    ''' returned; with Length 1000, C1 of length 30 inside and C2 of length 70 outside, the result
    ''' is 1000 * 30 / 100 = 300.
    ''' </summary>
    Public Function GetAdjustedLength(ByVal RoutedThroughConnections As VeltaNoDictionary) As Integer
        Try
            Dim ShouldCalculateLength As Boolean = False
            For Each CurrentAssociatedConnection As VeltaNoConnection In AssociatedConnections.List
                ' One associated connection outside the set is enough to require the proportional
                ' calculation.
                If RoutedThroughConnections.ContainsKey(CurrentAssociatedConnection.ID) = False Then
                    ShouldCalculateLength = True
                    Exit For
                End If
            Next
            If ShouldCalculateLength = False Then Return Length
            ' case a specific length must be calculated
            Dim TotalLength, TotalPartOfCurrentHarness As Double
            TotalLength = 0
            TotalPartOfCurrentHarness = 0
            For Each CurrentAssociatedConnection As VeltaNoConnection In AssociatedConnections.List
                TotalLength = TotalLength + CurrentAssociatedConnection.Length
                ' Only connections whose IDs are in the given set add to the share inside the
                ' harness.
                If RoutedThroughConnections.ContainsKey(CurrentAssociatedConnection.ID) Then TotalPartOfCurrentHarness = TotalPartOfCurrentHarness + CurrentAssociatedConnection.Length
            Next
            ' When the connection lengths sum to zero the division gives NaN, CInt throws, and the
            ' catch below returns the full Length.
            Return CInt(Me.Length * (TotalPartOfCurrentHarness / TotalLength))
        Catch ex As Exception
            Return Me.Length
        End Try
    End Function

    ''' <summary>
    ''' Places a pair of components into the source and destination sets. The first pair seeds them;
    ''' later pairs follow any component already known by ID, then shared LocatedIn parents, and
    ''' otherwise default to Component1 as source.
    ''' </summary>
    Private Sub SortSourceAndDestinationComponents(ByVal Component1 As VeltaNoWorkObject, ByVal Component2 As VeltaNoWorkObject)
        ' Ensures both fields exist, so the SourceComponents and DestinationComponents reads below
        ' return these fields rather than starting a new classification.
        If _SourceComponents Is Nothing Then
            _SourceComponents = New VeltaNoDictionary
            _DestinationComponents = New VeltaNoDictionary
        End If
        Try
            Dim AlreadyAssigned As Boolean = False
            Select Case SourceComponents.Count = 0
                Case True
                    ' Seed: Component1 becomes source and Component2 destination; if Component1 is
                    ' Nothing, Component2 alone becomes source.
                    Select Case Component1 Is Nothing
                        Case True
                            If Component2 IsNot Nothing Then SourceComponents.Add(Component2, "")
                        Case Else
                            SourceComponents.Add(Component1, "")
                            DestinationComponents.Add(Component2, "")
                    End Select
                    Exit Sub
                Case Else
                    ' A component already known by ID fixes the side of the other one, checking
                    ' Component1 in sources, Component2 in sources, then each in destinations.
                    Select Case True
                        Case Component1 IsNot Nothing AndAlso SourceComponents.ContainsKey(Component1.ID)
                            DestinationComponents.Add(Component2, "")
                            AlreadyAssigned = True
                        Case Component2 IsNot Nothing AndAlso SourceComponents.ContainsKey(Component2.ID)
                            DestinationComponents.Add(Component1, "")
                            AlreadyAssigned = True
                        Case Component1 IsNot Nothing AndAlso DestinationComponents.ContainsKey(Component1.ID)
                            SourceComponents.Add(Component2, "")
                            AlreadyAssigned = True
                        Case Component2 IsNot Nothing AndAlso DestinationComponents.ContainsKey(Component2.ID)
                            SourceComponents.Add(Component1, "")
                            AlreadyAssigned = True
                    End Select
            End Select
            If AlreadyAssigned Then Exit Sub
            ' Builds the LocatedIn parents of existing sources and destinations so unknown
            ' components can be matched by where they are located.
            Dim SourcesLocatedInWorkObjects As New VeltaNoDictionary
            For Each CurrentSource As VeltaNoWorkObject In SourceComponents.List
                SourcesLocatedInWorkObjects.Add(CurrentSource.LocatedIn, "")
            Next
            Dim DestinationsLocatedInWorkObjects As New VeltaNoDictionary
            For Each CurrentDestination As VeltaNoWorkObject In DestinationComponents.List
                DestinationsLocatedInWorkObjects.Add(CurrentDestination.LocatedIn, "")
            Next
            ' With sources {P} located in K and a call of (Q, R) where R is located in K, Q's
            ' location matches nothing, so R becomes source and Q destination.
            Select Case True
                Case Component1 IsNot Nothing AndAlso Component1.LocatedIn IsNot Nothing AndAlso SourcesLocatedInWorkObjects.ContainsKey(Component1.LocatedIn.ID)
                    SourceComponents.Add(Component1, "")
                    DestinationComponents.Add(Component2, "")
                Case Component1 IsNot Nothing AndAlso Component1.LocatedIn IsNot Nothing AndAlso DestinationsLocatedInWorkObjects.ContainsKey(Component1.LocatedIn.ID)
                    SourceComponents.Add(Component2, "")
                    DestinationComponents.Add(Component1, "")
                Case Component2 IsNot Nothing AndAlso Component2.LocatedIn IsNot Nothing AndAlso SourcesLocatedInWorkObjects.ContainsKey(Component2.LocatedIn.ID)
                    SourceComponents.Add(Component2, "")
                    DestinationComponents.Add(Component1, "")
                Case Else
                    SourceComponents.Add(Component1, "")
                    DestinationComponents.Add(Component2, "")
            End Select
        Catch ex As Exception
            ' On any error the pair is added in argument order, Component1 as source.
            SourceComponents.Add(Component1, "")
            DestinationComponents.Add(Component2, "")
        End Try
    End Sub

    ''' <summary>
    ''' Resets length cashed information.
    ''' </summary>
    Public Sub ResetLength()
        ' Both lengths go back to the -1 not-computed marker so they are recalculated on next
        ' read.
        _CashedQuantity = -1
        _CashedDerivedLength = -1
    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)
        ' The base handles the change first; this override then reacts to two property names.
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        If ValueHolder IsNot Nothing AndAlso ValueHolder.Name = "Flip" Then
            ' A "Flip" change rebuilds the ribbon so the flip command's active status follows the
            ' new value.
            Session.ActiveUI.SetRibbon()
        End If
        If ValueHolder IsNot Nothing AndAlso ValueHolder.Name = "Twisted group" Then
            ' A "Twisted group" change resets the linked work blocks of the top-most cable,
            ' including child caches, since they depend on the structure's grouping.
            For Each CurrentLinkedWorkBlock As VeltaNoWorkBlock In TopMostCable.LinkedWorkBlocks.List
                CurrentLinkedWorkBlock.ResetCashedValues(True)
            Next
        End If
    End Sub

End Class
