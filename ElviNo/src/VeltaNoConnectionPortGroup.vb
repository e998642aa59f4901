''' <summary>
''' Groups connection ports and ties them to connection point groups. Ports belong to the group
''' through "GroupedIn" links, and point groups attach to it through "Represents" links. Type and
''' FlowThrough are stored through the class property definitions "Type" and "Flow Through". Values
''' derived from links and properties are computed on first read and kept in private fields.
''' ResetCashedValues, link cache changes and UpdateCashedProperty clear those fields. Flow-through
''' groups pass connection grouping on to the points their ports link to, and cut, copy and delete
''' are cascaded to the grouped ports.
''' </summary>
Public Class VeltaNoConnectionPortGroup
  Inherits VeltaNoWorkObject

#Region " Constructors "

  Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
  End Sub

  Public Sub New(ByVal Parent As VeltaNoObject, _
                 Optional ByVal ClassName As String = "Connection port group", _
                 Optional ByVal Type As String = "", _
                 Optional ByVal FlowThrough As Boolean = False, _
                 Optional ByVal IsSystem As Boolean = False, _
                 Optional ByVal [ReadOnly] As Boolean = False, _
                 Optional ByVal FromDerivedClass As Boolean = False, _
                 Optional ByVal ReferenceworkBlock As VeltaNoWorkBlock = Nothing)

    MyBase.New(Parent, ClassName, ReferenceworkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)

    ' If the base constructor reports a creation error, Type and FlowThrough are left unset and
    ' the parent is not notified.
    If CreationError Then Exit Sub


    Me.Type = Type
    ' The FlowThrough setter writes only when the value differs from what is stored, so passing
    ' False on a new object whose stored value is not the TRUE constant causes no write.
    Me.FlowThrough = FlowThrough

    ' The parent's child-added event is raised here only when FromDerivedClass is False.
    If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
  End Sub

  Public Sub New(ByVal Parent As VeltaNoObject, _
                 ByVal ClassName As String, _
                 ByVal AssociatedConnectionPointGroupClass As VeltaNoClass, _
                 Optional ByVal FromDerivedClass As Boolean = False)

    MyBase.New(Parent, ClassName, Nothing, False, False, True, Nothing, False, Nothing)

    ' Type is taken from the associated class name only when a class is given; with Nothing, Type
    ' keeps whatever the property definition already returns and no default ports are made.
    If Not AssociatedConnectionPointGroupClass Is Nothing Then Me.Type = AssociatedConnectionPointGroupClass.Name
    Me.FlowThrough = False
    If Not AssociatedConnectionPointGroupClass Is Nothing Then
      CreateDefaultConnectionPorts(AssociatedConnectionPointGroupClass)
    End If

    If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
  End Sub

  Private Sub CreateDefaultConnectionPorts(ByVal ConnectionPointGroupClass As VeltaNoClass)
    ' The port count comes from the overloaded class setting "Default connection point number"; a
    ' missing setting means no ports are created.
    Dim DefaultConnectionPortNumberSetting As VeltaNoSetting = ConnectionPointGroupClass.GetOverloadedSettingByName("Default connection point number")
    If DefaultConnectionPortNumberSetting Is Nothing Then Exit Sub

    Dim DefaultConnectionPortNumber As Integer = 0

    ' A value that cannot convert to Integer leaves the count at 0, so the loop runs no times; a
    ' stored "3" makes three AddConnectionPort calls.
    Try
      DefaultConnectionPortNumber = CInt(DefaultConnectionPortNumberSetting(True))
    Catch ex As Exception

    End Try

    For Counter As Integer = 1 To DefaultConnectionPortNumber
      AddConnectionPort()
    Next

  End Sub

#End Region

#Region " Properties "

  ''' <summary>
  ''' Point groups linked to this group through "Represents" links are collected first. If there are
  ''' none, the groups owning the points that the grouped ports link to are used, and each one is
  ''' linked with "Represents" here. Reading this property can therefore create links, and later
  ''' reads find them directly. The result is kept until a reset or link cache change clears the
  ''' flag.
  ''' </summary>
  Public ReadOnly Property LinkedConnectionPointGroups() As VeltaNoDictionary
    Get
      If Not _LinkedConnectionPointGroupsCashed Then
        _CashedLinkedConnectionPointGroups = New VeltaNoDictionary
        For Each LinkedObject As VeltaNoBaseObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "Represents").List
          Dim LinkedConnectionPointGroup As VeltaNoConnectionPointGroup = TryCast(LinkedObject, VeltaNoConnectionPointGroup)
          If Not LinkedConnectionPointGroup Is Nothing Then _CashedLinkedConnectionPointGroups.Add(LinkedConnectionPointGroup, "")
        Next

        If (_CashedLinkedConnectionPointGroups.Count = 0) Then
          For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
            If Not ConnectionPort.LinkedConnectionPoint Is Nothing AndAlso
               Not ConnectionPort.LinkedConnectionPoint.AssociatedConnectionPointGroup Is Nothing Then
              ConnectionPort.LinkedConnectionPoint.AssociatedConnectionPointGroup.LinkWith(Me, "Represents", Nothing, True)
              _CashedLinkedConnectionPointGroups.Add(ConnectionPort.LinkedConnectionPoint.AssociatedConnectionPointGroup, "")
            End If
          Next
        End If

        _LinkedConnectionPointGroupsCashed = True
      End If
      Return _CashedLinkedConnectionPointGroups
    End Get
  End Property

  ''' <summary>
  ''' A separate flag is used so that an empty result still counts as computed and is not rebuilt on
  ''' every read.
  ''' </summary>
  Private _LinkedConnectionPointGroupsCashed As Boolean = False
  Private _CashedLinkedConnectionPointGroups As VeltaNoDictionary

  ''' <summary>
  ''' Ports are the objects linked to this group through "GroupedIn" links, filtered to
  ''' VeltaNoConnectionPort; other linked types are skipped.
  ''' </summary>
  Public Overridable ReadOnly Property GroupedConnectionPorts() As VeltaNoDictionary
    Get
      If Not _GroupedConnectionPortsCashed Then
        _CashedGroupedConnectionPorts = New VeltaNoDictionary
        For Each LinkedObject As VeltaNoBaseObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "GroupedIn").List
          Dim LinkedConnectionPort As VeltaNoConnectionPort = TryCast(LinkedObject, VeltaNoConnectionPort)
          If Not LinkedConnectionPort Is Nothing Then _CashedGroupedConnectionPorts.Add(LinkedConnectionPort, "")
        Next
        _GroupedConnectionPortsCashed = True
      End If
      Return _CashedGroupedConnectionPorts
    End Get
  End Property
  Private _GroupedConnectionPortsCashed As Boolean = False
  ''' <summary>
  ''' Declared Protected, so derived classes can read or replace the cached port dictionary.
  ''' </summary>
  Protected _CashedGroupedConnectionPorts As VeltaNoDictionary

  Public Property FlowThrough() As Boolean
    Get
      ' The stored value is re-read only when the cached definition has been cleared, so the
      ' definition and the Boolean value are refreshed together.
      If _CashedFlowThroughPropertyDefinition Is Nothing Then
        _CashedFlowThroughPropertyDefinition = [Class]("Flow Through", True)
        Dim FlowThroughValue As String = _CashedFlowThroughPropertyDefinition.GetValue(Me, True)
        ' Any stored value other than cstVeltaNoTRUE, including an empty one, reads as False.
        If FlowThroughValue = cstVeltaNoTRUE Then
          _CashedFlowThrough = True
        Else : _CashedFlowThrough = False
        End If
      End If
      Return _CashedFlowThrough
    End Get
    Set(ByVal Value As Boolean)
      If Value <> FlowThrough Then
        Select Case Value
          Case True : [Class]("Flow Through", True).SetValue(Me, cstVeltaNoTRUE, True, False)
          Case False : [Class]("Flow Through", True).SetValue(Me, cstVeltaNoFALSE, True, False)
        End Select
      End If
    End Set
  End Property
  Private _CashedFlowThroughPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  Private _CashedFlowThrough As Boolean

  Public Property Type() As String
    Get
      If _CashedTypePropertyDefinition Is Nothing Then
        ' Only the property definition is cached; every read of Type calls GetValue again, so Type
        ' is always current with the stored value.
        _CashedTypePropertyDefinition = [Class]("Type", True)
      End If
      Return _CashedTypePropertyDefinition.GetValue(Me, True)
    End Get
    Set(ByVal Value As String)
      [Class]("Type", True).SetValue(Me, Value, True, False)
    End Set
  End Property
  Private _CashedTypePropertyDefinition As VeltaNoPropertyDefinition = Nothing

  ''' <summary>
  ''' Port labels are joined with " - " and the displayed type is appended in parentheses. For
  ''' example, ports "1" and "2" with type "PLC IO" give "1 - 2 (PLC IO)", and a group with no ports
  ''' gives " (PLC IO)".
  ''' </summary>
  Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
    Get
      Dim Result As String = ""
      For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
        If Result <> "" Then Result &= " - "
        Result &= ConnectionPort.DisplayedLabel(False)
      Next
      Return Result & " (" & GetDisplayedType(Nothing) & ")"
    End Get
  End Property

  Public Overrides ReadOnly Property IconName() As String
    Get
      ' The icon comes from the class named by Type, or from TypeClass when Type is empty. If
      ' neither is found, the base icon is used. The result is kept until a reset or a change of
      ' the Type definition.
      If _CashedIconName Is Nothing Then
        If Type <> "" Then
          Dim TypeClass As VeltaNoClass = Environment(True).GetClassByName(Type)
          If Not TypeClass Is Nothing Then
            _CashedIconName = TypeClass.IconName
          End If
        Else
          If Not Me.TypeClass Is Nothing Then
            _CashedIconName = Me.TypeClass.IconName
          End If
        End If
        If _CashedIconName Is Nothing Then _CashedIconName = MyBase.IconName
      End If
      Return _CashedIconName
    End Get
  End Property
  Private _CashedIconName As String = Nothing

  Public ReadOnly Property TypeClass() As VeltaNoClass
    Get
      ' Only a found class is cached; when the lookup returns Nothing, it is retried on the next
      ' read.
      If _CashedTypeClass Is Nothing Then
        _CashedTypeClass = Environment(True).GetClassByName(Type)
      End If
      Return _CashedTypeClass
    End Get
  End Property
  Private _CashedTypeClass As VeltaNoClass = Nothing

  ''' <summary>
  ''' True when the type class derives from any of the seven listed classes; a group without a type
  ''' class gives False.
  ''' </summary>
  Public ReadOnly Property IsRequiredByPLCWizard() As Boolean
    Get
      If TypeClass Is Nothing Then Return False

      Select Case True
        Case TypeClass.IsSubClassOf("PLC IO", True)
          Return True
        Case TypeClass.IsSubClassOf("Feed common", True)
          Return True
        Case TypeClass.IsSubClassOf("Return common", True)
          Return True
        Case TypeClass.IsSubClassOf("Generic terminal (Left)", True)
          Return True
        Case TypeClass.IsSubClassOf("Generic terminal (Right)", True)
          Return True
        Case TypeClass.IsSubClassOf("Communication port (Right)", True)
          Return True
        Case TypeClass.IsSubClassOf("Communication port (Left)", True)
          Return True
        Case Else
          Return False
      End Select
    End Get
  End Property

  Public Overrides ReadOnly Property IsLocatable() As Boolean
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property SpliceIndex() As Integer
    Get
      Try
        ' The index is 1-based: for a parent whose class derives from "Harness boot", it is the
        ' position in ChildrenSpliceJunctions plus one, so the third entry gives 2 + 1 = 3. A
        ' missing parent, missing class or other parent class gives 0, and any exception also
        ' gives 0. If the parent is a harness boot but does not hold this ID, no case matches and
        ' -1 is returned and recomputed on the next read.
        If _CashedSpliceIndex < 0 Then
          Select Case True
            Case ParentWorkObject Is Nothing
              _CashedSpliceIndex = 0
            Case ParentWorkObject.Class Is Nothing OrElse Not ParentWorkObject.Class.IsSubClassOf("Harness boot", True)
              _CashedSpliceIndex = 0
            Case ParentWorkObject.ChildrenSpliceJunctions.ContainsKey(ID)
              _CashedSpliceIndex = ParentWorkObject.ChildrenSpliceJunctions.List.IndexOf(Me)
              _CashedSpliceIndex += 1
          End Select
        End If
      Catch ex As Exception
        _CashedSpliceIndex = 0
      End Try

      Return _CashedSpliceIndex
    End Get
  End Property
  ''' <summary>
  ''' -1 marks the splice index as not yet computed.
  ''' </summary>
  Private _CashedSpliceIndex As Integer = -1

#End Region

#Region " Methods "

  Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    ' When the base returns False, this class's caches are left as they are and False is passed
    ' on.
    If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

    ' All lazily computed fields are cleared, so each one is rebuilt from links and properties on
    ' its next read.
    _LinkedConnectionPointGroupsCashed = False
    _GroupedConnectionPortsCashed = False
    _CashedFlowThroughPropertyDefinition = Nothing
    _CashedTypePropertyDefinition = Nothing
    _CashedIconName = Nothing
    _CashedTypeClass = Nothing
    _CashedNavigationObjects = Nothing
    _CashedSpliceIndex = -1

    Return True
  End Function

  Public Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
    MyBase.AddToLinkCash(LinkToAdd)
    ' Adding or removing a link can change the "GroupedIn" and "Represents" sets, so both
    ' link-derived caches are marked stale; navigation objects are not cleared here.
    _LinkedConnectionPointGroupsCashed = False
    _GroupedConnectionPortsCashed = False
  End Sub

  Public Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
    MyBase.RemoveFromLinkCash(LinkToRemove)
    _LinkedConnectionPointGroupsCashed = False
    _GroupedConnectionPortsCashed = False
  End Sub

  Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
    MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
    ' Only caches built from the changed definition are dropped. Clearing the FlowThrough
    ' definition also forces the Boolean to be re-read, and a Type change also clears the icon.
    If ReferencePropertyDefinition Is _CashedFlowThroughPropertyDefinition Then _CashedFlowThroughPropertyDefinition = Nothing
    If ReferencePropertyDefinition Is _CashedTypePropertyDefinition Then
      _CashedTypePropertyDefinition = Nothing
      _CashedIconName = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Get the group of connections that are linked to this group of ports
  ''' </summary>
  Public Overridable Function GetGroupedConnections(ByVal ProcessedConnectionPoints As HashSet(Of String), _
                                                    ByRef AssociatedEquipotentials As VeltaNoGroupedConnectionsNetList, _
                                                    Optional ByVal ProcessedConnections As List(Of VeltaNoConnection) = Nothing, _
                                                    Optional ByRef ConnectedConnectionPorts As VeltaNoDictionary = Nothing) As List(Of VeltaNoConnection)
    ' A group that is not flow-through adds nothing and returns the list it was given, which may
    ' be Nothing.
    If Not FlowThrough Then Return ProcessedConnections
    If ProcessedConnections Is Nothing Then ProcessedConnections = New List(Of VeltaNoConnection)
    If ConnectedConnectionPorts Is Nothing Then ConnectedConnectionPorts = New VeltaNoDictionary

    Dim ExtendedGroupedConnectionPorts As VeltaNoDictionary = GetExtendedGroupedConnectionPorts()

    ' If any port is already in ConnectedConnectionPorts, this group has already been visited, so
    ' returning here stops the recursion through linked points from looping.
    For Each ConnectionPort As VeltaNoConnectionPort In ExtendedGroupedConnectionPorts.List
      If ConnectedConnectionPorts.ContainsKey(ConnectionPort.ID) Then Return ProcessedConnections
    Next

    ' All ports are recorded before any recursion, so re-entering this group through a linked
    ' point hits the check above.
    For Each ConnectionPort As VeltaNoConnectionPort In ExtendedGroupedConnectionPorts.List
      ConnectionPort.AddToConnectionPortCollectionIfNeeded(ConnectedConnectionPorts)
    Next

    ' For each port whose linked point has not been processed, the points at the same index
    ' position in the top-level graphical object are gathered, and grouping continues from the
    ' linked point. ProcessedConnections is passed along and reassigned, so results build up
    ' across ports.
    For Each ConnectionPort As VeltaNoConnectionPort In ExtendedGroupedConnectionPorts.List
      If Not ConnectionPort.LinkedConnectionPoint Is Nothing AndAlso
         Not ProcessedConnectionPoints.Contains(ConnectionPort.LinkedConnectionPoint.ID) Then
        Dim LinkedConnectionPointIndex As String = ConnectionPort.LinkedConnectionPoint.Index(ConnectionPort.LinkedConnectionPoint.TopLevelParentGraphicalElement)
        Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = ConnectionPort.LinkedConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList
        Dim ConnectionPoints As VeltaNoDictionary = ConnectionPointsByPositions.Item(LinkedConnectionPointIndex)
        ProcessedConnections = ConnectionPort.LinkedConnectionPoint.GetGroupedConnections(ConnectionPoints, AssociatedEquipotentials, _
                                                                                          ProcessedConnectionPoints, ProcessedConnections, _
                                                                                          True, ConnectedConnectionPorts, True, False)
      End If
    Next

    Return ProcessedConnections
  End Function

  ''' <summary>
  ''' Return the collection of grouped connection ports that are linked together by being part of flow-though
  ''' connection port group
  ''' </summary>
  Public Overridable Function GetExtendedGroupedConnectionPorts() As VeltaNoDictionary
    ' In this class the extended set is just the grouped ports; overrides can widen it.
    Return GroupedConnectionPorts
  End Function

#End Region

#Region " Compatibility management "

  Public Overridable Function IsCompatibleWith(ByVal ConnectionPointGroup As VeltaNoConnectionPointGroup) As Boolean
    ' Compatible when the point group's class derives from the class named by Type, trimmed and
    ' upper-cased.
    If ConnectionPointGroup.Class.IsSubClassOf(Type.Trim.ToUpper, True) Then Return True
    Return False
  End Function

#End Region

#Region " Query management "

  Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, _
                                          ByVal QueryParameters As VeltaNoQueryParameters, _
                                          ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

    ' The query name is matched exactly against upper-case strings, and unknown names are passed
    ' on to the base class.
    Select Case BaseQuery
      Case "GROUPEDPORTS", "GetGroupedPorts".ToUpper
        QueryResult.ResultList = GetGroupedPorts()
      Case "TYPECLASS"
        QueryResult.ResultList = GetTypeClass()
      Case "DisplayedType".ToUpper, "GetDisplayedType".ToUpper
        QueryResult(True) = GetDisplayedType(QueryResult)
      Case "GetSpliceIndex".ToUpper
        QueryResult(True) = GetSpliceIndex()
      Case Else
        QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
    End Select

    Return QueryResult
  End Function

  Private Function GetSpliceIndex() As String
    Dim ReturnValue As String = ""
    ' Indexes below 1, that is 0 or -1, give an empty string instead of a number.
    If SpliceIndex < 1 Then Return ReturnValue
    Try
      ReturnValue = SpliceIndex.ToString
    Catch ex As Exception
      ReturnValue = ""
    End Try
    Return ReturnValue
  End Function

  Protected Overridable Function GetDisplayedType(Optional ByVal QueryResult As VeltaNoQueryResult = Nothing) As String
    Dim ReturnValue As String = ""
    Try
      ' Reading Type fills _CashedTypePropertyDefinition first, so the query result records the
      ' Type definition as the last queried property.
      ReturnValue = Type
      If Not QueryResult Is Nothing Then
        QueryResult.LastQueriedPropertyDefinition = _CashedTypePropertyDefinition
      End If
    Catch ex As Exception

    End Try

    ' Under the IEC symbol standard, the case-sensitive words "Left" and "Right" become "Top" and
    ' "Bottom", so "Generic terminal (Left)" shows as "Generic terminal (Top)".
    If RootObject.CurrentLibrary IsNot Nothing _
      AndAlso RootObject.CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEC Then
      ReturnValue = ReturnValue.Replace("Left", "Top")
      ReturnValue = ReturnValue.Replace("Right", "Bottom")
    End If

    Return ReturnValue
  End Function

  Public Function GetTypeClass() As List(Of VeltaNoObject)
    ' Returns a list with zero or one entry, so query callers get an empty list when no type class
    ' is found.
    Dim Result As New List(Of VeltaNoObject)
    If Not TypeClass Is Nothing Then Result.Add(TypeClass)
    Return Result
  End Function

  Private Function GetGroupedPorts() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
      Result.Add(ConnectionPort)
    Next
    Return Result
  End Function

#End Region

#Region " Navigation management "

  Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
    Get
      ' The navigation targets are the parent work blocks of the linked point groups, and point
      ' groups without a work block are skipped. Because this reads LinkedConnectionPointGroups,
      ' it can create "Represents" links the first time.
      If _CashedNavigationObjects Is Nothing Then
        _CashedNavigationObjects = New VeltaNoDictionary
        If LinkedConnectionPointGroups.Count = 0 Then
          _CashedNavigationObjects = New VeltaNoDictionary
          Return _CashedNavigationObjects
        End If

        _CashedNavigationObjects = New VeltaNoDictionary
        For Each ConnectionPointGroup As VeltaNoConnectionPointGroup In LinkedConnectionPointGroups.List
          If Not ConnectionPointGroup.ParentWorkBlock Is Nothing Then
            _CashedNavigationObjects.Add(ConnectionPointGroup.ParentWorkBlock, "")
          End If
        Next
      End If
      Return _CashedNavigationObjects
    End Get
  End Property

#End Region

#Region " Overridden methods "

  Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
    ' The grouped ports are deleted first, without confirmation. The group itself is then deleted
    ' only if it is still valid afterwards. The base delete always receives False for
    ' DeleteFromCutOperation.
    For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
      ConnectionPort.DeleteObject(True, False, False, DeleteFromCutOperation)
    Next
    If IsValid(False, False) Then
      MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)
    End If
  End Sub

  Public Function AddConnectionPort() As VeltaNoConnectionPort
    ' The new port is created under this group's parent, not under the group itself, and is tied
    ' to the group through AssociatedConnectionPortGroup.
    Dim NewConnectionPort As New VeltaNoConnectionPort(Parent(False), "Connection port", Nothing, False, False, False)
    NewConnectionPort.AssociatedConnectionPortGroup = Me
    Return NewConnectionPort
  End Function

  Public Overrides Sub Cut(Optional ByVal ClearCopiedObjectList As Boolean = False, _
                           Optional ByVal ForceCTRLPressed As Boolean = False, _
                           Optional ByVal ResetFunctionCall As Boolean = True)
    MyBase.Cut(ClearCopiedObjectList, ForceCTRLPressed, ResetFunctionCall)
    ' Each grouped port is cut after the group, with False for clearing the copied list and True
    ' for ForceCTRLPressed.
    For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
      ConnectionPort.Cut(False, True, ResetFunctionCall)
    Next
  End Sub

  Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, _
                            Optional ByVal ForceCTRLPressed As Boolean = False)
    MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)
    ' Each grouped port is copied after the group, with the same False and True flags as in Cut.
    For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
      ConnectionPort.Copy(False, True)
    Next
  End Sub

  ''' <summary>
  ''' Try to link the target ConnectionPointGroup if needed and check for ports compatibility
  ''' </summary>
  ''' <returns>True if linking (and compatibility check) was successful. False if not needed or failed</returns>
  Public Overrides Function LinkWithCompatibleConnectionPortGroup(ByVal ConnectionPointGroupToLinkWith As VeltaNoConnectionPointGroup) As VeltaNoConnectionPortGroup
    Dim CompatiblePortGroups As New List(Of VeltaNoConnectionPortGroup)
    ' This group is the only candidate. When it is compatible, the point group links to it with
    ' "Represents" and it is returned; otherwise Nothing is returned.
    If IsCompatibleWith(ConnectionPointGroupToLinkWith) Then CompatiblePortGroups.Add(Me)

    Dim SelectedPortGroup As VeltaNoConnectionPortGroup = Nothing
    If CompatiblePortGroups.Count > 0 Then
      SelectedPortGroup = CompatiblePortGroups(0)
      ConnectionPointGroupToLinkWith.LinkWith(SelectedPortGroup, "Represents", Nothing, True)
    End If

    Return SelectedPortGroup
  End Function

  Protected Overrides Function FilterObjectsToMap(ByVal SourceObject As VeltaNoWorkObject, ByVal PotentialObjectsToMapTo As VeltaNoDictionary, ByVal SinkingOperation As VeltaNoPropertyDefinition.MappingOperations, ByVal MappedObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)) As VeltaNoDictionary
    Dim Result As VeltaNoDictionary = MyBase.FilterObjectsToMap(SourceObject, PotentialObjectsToMapTo, SinkingOperation, MappedObjects)
    ' The base result is narrowed further only when this object is not a terminal junction; a
    ' terminal junction returns the base result unchanged.
    Dim TerminalJunction As VeltaNoTerminalJunction = TryCast(Me, VeltaNoTerminalJunction)

    If TerminalJunction Is Nothing Then
      For Each PotentialWorkObject As VeltaNoWorkObject In Result.List
        Dim PortGroup As VeltaNoConnectionPortGroup = TryCast(PotentialWorkObject, VeltaNoConnectionPortGroup)
        ' A candidate is considered only when it is a port group with the same number of grouped
        ' ports as this one.
        If Not PortGroup Is Nothing AndAlso PortGroup.GroupedConnectionPorts.Count = Me.GroupedConnectionPorts.Count Then
          Dim CompatibleWorkIDCounter As Integer = 0
          Dim MatchedPotentialPorts As New HashSet(Of VeltaNoConnectionPort)

          'We must narrow the search : the work ID of the connection port should match
          For Each ConnectionPort As VeltaNoConnectionPort In Me.GroupedConnectionPorts.List
            For Each PotentialPort As VeltaNoConnectionPort In PortGroup.GroupedConnectionPorts.List
              ' Work IDs are compared trimmed and case-insensitively. Each candidate port is matched
              ' at most once, so the counter counts distinct matched ports. For example, ports A,A
              ' against a candidate A,B give 1 match, which is less than the port count.
              If Not MatchedPotentialPorts.Contains(PotentialPort) AndAlso
                 ConnectionPort.WorkIDProperty.GetValue(ConnectionPort, True).Trim.ToUpper = PotentialPort.WorkIDProperty.GetValue(PotentialPort, True).Trim.ToUpper Then
                MatchedPotentialPorts.Add(PotentialPort)
                CompatibleWorkIDCounter += 1
                Exit For
              End If
            Next
          Next

          ' The first candidate whose ports all matched and which is not already a mapping target
          ' is returned alone. If no candidate qualifies, the whole base result is returned.
          If CompatibleWorkIDCounter = Me.GroupedConnectionPorts.Count AndAlso
             Not MappedObjects.ContainsValue(PortGroup) Then
            Dim FilteredPortGroups As New VeltaNoDictionary
            FilteredPortGroups.Add(PortGroup, "")
            Return FilteredPortGroups
          End If

        End If
      Next
    End If

    Return Result
  End Function

  Public Overrides Function GetFirstLevelDisplayedLabel() As String
    ' The first-level label is the same as the non-extended displayed label: the port labels
    ' followed by the type.
    Return DisplayedLabel(False)
  End Function

#End Region

End Class
