''' <summary>
''' Represents one PLC input/output channel as a connection-port group whose data lives in named
''' property definitions of its class rather than in fields. Object references such as the connected
''' element or module block are stored as hierarchical path strings and resolved through Session on
''' every read. EvaluateQuery maps upper-case query names onto private helpers that walk the linked
''' connection points of the grouped ports to find connected elements, terminal strips or the owning
''' system. CopyIOInfo and ClearIOInfo transfer or blank the channel's data through the typed
''' properties. ResetCashedValues must run for a cached system lookup to be recomputed.
''' </summary>
Public Class VeltaNoPLCIO
    Inherits VeltaNoConnectionPortGroup

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal ParentWorkObject As VeltaNoWorkObject,
                   Optional ByVal ClassName As String = "I-O",
                   Optional ByVal Neutral As Boolean = True,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False,
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing)
        MyBase.New(ParentWorkObject, ClassName, "",
                   Neutral, IsSystem, [ReadOnly], True,
                   ReferenceWorkBlock)
        If CreationError Then Exit Sub
        ' A derived class passes FromDerivedClass True so that it can raise ObjectChildAdded
        ' itself once its own setup is done. The parent is then never notified twice or before the
        ' object is complete. When the base constructor flags CreationError, the line above
        ' returns first, so no event is raised for a failed object.
        If Not FromDerivedClass Then Parent(False).RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject,
                    ByVal AssociatedConnectionPointGroupClass As VeltaNoClass,
                    Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "I-O", AssociatedConnectionPointGroupClass, FromDerivedClass)
        ' Follows the same rule as the other constructor: the parent is notified here only when no
        ' derived constructor will do it later.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public ReadOnly Property ParentModule As VeltaNoPLCModule
        Get
            Return TryCast(ParentWorkObject, VeltaNoPLCModule)
        End Get
    End Property

    Public ReadOnly Property ParentPLC As VeltaNoWorkObject
        Get
            ' Climbs the parent chain one level at a time and returns the first ancestor that is a
            ' VeltaNoPLC. The walk stops at Session or at a missing parent and then yields
            ' Nothing, so an I/O that sits outside any PLC returns Nothing rather than failing.
            Dim CurParent As VeltaNoObject = Parent(False)
            Do While Not CurParent Is Nothing AndAlso Not CurParent Is Session
                Dim AsPLC As VeltaNoPLC = TryCast(CurParent, VeltaNoPLC)
                If AsPLC IsNot Nothing Then
                    Return AsPLC
                Else
                    CurParent = CurParent.Parent(False)
                End If
            Loop
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Holds the Prefix setting object found on the class, not its value. A later read therefore
    ''' still sees a changed value without looking the setting up again.
    ''' </summary>
    Private _CashedPrefixDSetting As VeltaNoSetting = Nothing
    Public Property Prefix As String
        Get
            ' The lookup is retried on each read while it returns Nothing, so a class without a
            ' Prefix setting always yields an empty string.
            If _CashedPrefixDSetting Is Nothing Then _CashedPrefixDSetting = [Class].GetOverloadedSettingByName("Prefix")
            If _CashedPrefixDSetting IsNot Nothing Then
                Return _CashedPrefixDSetting(True)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            ' The setter looks the setting up again instead of using the cached one, and it leaves
            ' the cache untouched. If the class has no Prefix setting, the assignment is silently
            ' dropped.
            Dim PrefixDSetting As VeltaNoSetting = [Class].GetOverloadedSettingByName("Prefix")
            If PrefixDSetting IsNot Nothing Then PrefixDSetting(True) = value
        End Set
    End Property
    Public Overloads Property Description(Optional ByVal ProcessQueries As Boolean = True) As String
        Get
            ' ProcessQueries False returns the stored text as it is, without query processing.
            ' CopyIOInfo relies on this to copy the raw definition rather than an evaluated
            ' result.
            Return [Class].PropertyDefinition("Description", True).GetValue(Me, ProcessQueries)
        End Get
        Set(ByVal Value As String)
            [Class].PropertyDefinition("Description", True).SetValue(Me, Value, True, False)
        End Set
    End Property
    Public Property RequiresTerminals As Boolean
        Get
            Dim TerminalsSPDef As VeltaNoPropertyDefinition = [Class].PropertyDefinition("Requires terminals", True)
            Dim ReqTermPV As String = TerminalsSPDef.GetValue(Me, True)
            ' Any stored value other than cstVeltaNoTRUE, including an empty one, reads as False.
            If ReqTermPV = cstVeltaNoTRUE Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' The flag is stored as one of the two string constants, so the getter can compare
            ' against cstVeltaNoTRUE.
            Select Case value
                Case True : [Class].PropertyDefinition("Requires terminals", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else : [Class].PropertyDefinition("Requires terminals", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
        End Set
    End Property
    Public Property ConnectedTo As VeltaNoGraphicalObject
        Get
            ' The stored value is a hierarchical path. If it no longer resolves, or resolves to an
            ' object that is not graphical, the TryCast makes the getter return Nothing.
            Dim Hpath As String = [Class].PropertyDefinition("Connected to", True).GetValue(Me, True)
            Return TryCast(Session.GetObjectByHierarchicalPath(Hpath), VeltaNoGraphicalObject)
        End Get
        Set(ByVal value As VeltaNoGraphicalObject)
            ' Clearing stores an empty path instead of removing the value, so the getter resolves
            ' to Nothing afterwards.
            If value Is Nothing Then
                [Class].PropertyDefinition("Connected to", True).SetValue(Me, "", True, False)
            Else
                [Class].PropertyDefinition("Connected to", True).SetValue(Me, value.HierarchicalPathByString, True, False)
            End If
        End Set
    End Property
    Public Property ModuleBlock As VeltaNoGraphicalObject
        Get
            ' Stored and resolved the same way as ConnectedTo, as a path string looked up through
            ' Session.
            Dim Hpath As String = [Class].PropertyDefinition("Module block", True).GetValue(Me, True)
            Return TryCast(Session.GetObjectByHierarchicalPath(Hpath), VeltaNoGraphicalObject)
        End Get
        Set(ByVal value As VeltaNoGraphicalObject)
            If value Is Nothing Then
                [Class].PropertyDefinition("Module block", True).SetValue(Me, "", True, False)
            Else
                [Class].PropertyDefinition("Module block", True).SetValue(Me, value.HierarchicalPathByString, True, False)
            End If
        End Set
    End Property
    Public Property RequiredItemTag As String
        Get
            Return [Class].PropertyDefinition("Required item tag", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required item tag", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredWireNumbers As String
        Get
            Return [Class].PropertyDefinition("Required wire numbers", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required wire numbers", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredLocation As String
        Get
            Return [Class].PropertyDefinition("Required Location", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required Location", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredOwnerPLC As String
        Get
            Return [Class].PropertyDefinition("Required Owner PLC", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required Owner PLC", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property ChannelName As String
        Get
            ' The channel name is kept in the class's generic "Name" property definition, which is
            ' why IsSystemIOProperty also treats "Name" as an I/O property.
            Return [Class].PropertyDefinition("Name", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Name", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredModuleName As String
        Get
            Return [Class].PropertyDefinition("Required Module", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required Module", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredJunctionBoxName As String
        Get
            Return [Class].PropertyDefinition("Required Junction Box", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required Junction Box", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredTerminals As String
        Get
            Return [Class].PropertyDefinition("Required Terminals", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required Terminals", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredLocationForItem As String
        Get
            ' Reads and writes the same "Required location for connected item" definition as
            ' RequiredLocationForConnectedItem below, so the two properties are aliases.
            Return [Class].PropertyDefinition("Required location for connected item", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required location for connected item", True).SetValue(Me, value, True, False)
        End Set
    End Property
    Public Property RequiredLocationForConnectedItem As String
        Get
            Return [Class].PropertyDefinition("Required location for connected item", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].PropertyDefinition("Required location for connected item", True).SetValue(Me, value, True, False)
        End Set
    End Property
    ''' <summary>
    ''' Caches the result of the link search below. The separate flag is needed because Nothing is a
    ''' valid cached result: an I/O with no system would otherwise repeat the search on every read.
    ''' </summary>
    Private _CashedAssociatedSystem As VeltaNoSystem = Nothing
    Private _AssociatedSystemCashed As Boolean = False
    Public ReadOnly Property AssociatedSystem As VeltaNoSystem
        Get
            If Not _AssociatedSystemCashed Then
                _CashedAssociatedSystem = Nothing
                ' Takes the first object linked to this one in the FROM direction under
                ' "GroupedIn" that is a VeltaNoSystem. Any other linked objects are skipped.
                For Each CurLinked As VeltaNoObject In GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "GroupedIn")
                    Dim CurAsSys As VeltaNoSystem = TryCast(CurLinked, VeltaNoSystem)
                    If CurAsSys IsNot Nothing Then
                        _CashedAssociatedSystem = CurAsSys
                        Exit For
                    End If
                Next
                ' The flag stays set until ResetCashedValues clears it, so links added later are
                ' not seen before a reset.
                _AssociatedSystemCashed = True
            End If
            Return _CashedAssociatedSystem
        End Get
    End Property
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim AsObjetcList As New List(Of VeltaNoObject)
        ' Each case label is upper-cased, so BaseQuery must arrive in upper case. For example,
        ' "GETPARENTMODULE" and "PARENTCARD" both reach GetParentCard. Names that match no case
        ' fall through to the base class.
        Select Case BaseQuery
            Case "PARENTCARD", "GetParentCard".ToUpper, "GetParentModule".ToUpper
                AsObjetcList = GetParentCard()
                QueryResult.ResultList = AsObjetcList
            Case "PREFIX", "GetPrefix".ToUpper
                QueryResult(True) = GetPrefix()
            Case "GETCONNECTEDELEMENT", "GetConnectedElements".ToUpper
                ' FlowThrough comes from the query parameters and decides whether the connection
                ' search continues past intermediate points.
                AsObjetcList = GetConnectedElements(QueryParameters.FlowThrough)
                QueryResult.ResultList = AsObjetcList
            Case "GETTHROUGHTERMINALSTRIP", "GetThroughTerminalStrip".ToUpper
                AsObjetcList = GetThroughTerminalStrip()
                QueryResult.ResultList = AsObjetcList
            Case "GetSystemOwner".ToUpper
                AsObjetcList = GetSystemOwner()
                QueryResult.ResultList = AsObjetcList
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    Private Function GetSystemOwner() As List(Of VeltaNoObject)
        Dim ReVal As New List(Of VeltaNoObject)
        ' Select Case True runs only the first case that holds. A direct ParentSystem therefore
        ' wins over a system linked through "GroupedIn". The list holds at most one entry and is
        ' empty when neither exists.
        Select Case True
            Case ParentSystem IsNot Nothing : ReVal.Add(ParentSystem)
            Case AssociatedSystem IsNot Nothing : ReVal.Add(AssociatedSystem)
        End Select
        Return ReVal
    End Function
    Private Function GetConnectedElements(Optional ByVal FlowThrough As Boolean = True) As List(Of VeltaNoObject)
        Dim ReVal As New List(Of VeltaNoObject)
        For Each ConP As VeltaNoConnectionPort In GroupedConnectionPorts.List
            ' A fresh collection is built for each port, so the ambiguity test below is made per
            ' port, not across the whole group.
            Dim CEs As New VeltaNoDictionary
            If ConP.LinkedConnectionPoint IsNot Nothing Then
                For Each PotentialConnected As VeltaNoConnectionPoint In ConP.LinkedConnectionPoint.GetConnectedConnectionPoints(Nothing, Nothing, FlowThrough, False)
                    If PotentialConnected.RepresentedConnectionPort IsNot Nothing Then
                        ' Each connected point is reduced to the nearest work-field object with an
                        ' ID above its port. Points that reduce to this I/O's own such object are
                        ' ignored, so the I/O never reports itself.
                        If Not PotentialConnected.RepresentedConnectionPort.FirstWorkFieldObjectWithIDUp(False) Is FirstWorkFieldObjectWithIDUp(False) Then
                            CEs.Add(PotentialConnected.RepresentedConnectionPort.FirstWorkFieldObjectWithIDUp(False), "")
                        End If
                    End If
                Next
            End If
            ' A port adds an element only when its collection holds exactly one entry. For
            ' example, a port reaching only device A adds A, while a port reaching both A and B
            ' adds nothing. The Contains check keeps an element reached through several ports in
            ' the result only once.
            If CEs.Count = 1 Then
                Dim AsObj As VeltaNoObject = TryCast(CEs.List(0), VeltaNoObject)
                If AsObj IsNot Nothing AndAlso Not ReVal.Contains(AsObj) Then ReVal.Add(AsObj)
            End If
        Next
        Return ReVal
    End Function
    Private Function GetThroughTerminalStrip() As List(Of VeltaNoObject)
        Dim ReVal As New List(Of VeltaNoObject)
        For Each ConP As VeltaNoConnectionPort In GroupedConnectionPorts.List
            If ConP.LinkedConnectionPoint IsNot Nothing Then
                ' FlowThrough is fixed to False here, so only terminal strips on points directly
                ' connected to the ports are found. Strips further along the wiring are not found.
                For Each PotentialConnected As VeltaNoConnectionPoint In ConP.LinkedConnectionPoint.GetConnectedConnectionPoints(Nothing, Nothing, False, False)
                    ' The conditions short-circuit left to right, so a port with no terminal
                    ' junction, or a junction with no strip, is skipped before the next level is
                    ' read. The last condition keeps each strip in the result only once.
                    If PotentialConnected.RepresentedConnectionPort IsNot Nothing AndAlso
                       PotentialConnected.RepresentedConnectionPort.ParentTerminalJunction IsNot Nothing AndAlso
                       PotentialConnected.RepresentedConnectionPort.ParentTerminalJunction.ParentTerminalStrip IsNot Nothing AndAlso
                       Not ReVal.Contains(PotentialConnected.RepresentedConnectionPort.ParentTerminalJunction.ParentTerminalStrip) Then
                        ReVal.Add(PotentialConnected.RepresentedConnectionPort.ParentTerminalJunction.ParentTerminalStrip)
                    End If
                Next
            End If
        Next
        Return ReVal
    End Function
    Public Function GetPrefix() As String
        Dim ReVal As String = ""
        If TypeClass IsNot Nothing Then
            ' Unlike the Prefix property, which reads [Class], this reads the setting from
            ' TypeClass. It returns an empty string when TypeClass or its setting is missing.
            Dim AParentDSetting As VeltaNoSetting = TypeClass.GetOverloadedSettingByName("Prefix")
            If AParentDSetting IsNot Nothing Then ReVal = AParentDSetting(True)
        End If
        Return ReVal
    End Function
    Public Function GetParentCard() As List(Of VeltaNoObject)
        Dim Revalue As New List(Of VeltaNoObject)
        ' The result holds at most one entry, and it is empty when the parent work object is not a
        ' VeltaNoPLCModule.
        If ParentModule IsNot Nothing Then Revalue.Add(ParentModule)
        Return Revalue
    End Function


    Public Sub CopyIOInfo(ByVal SourceIO As VeltaNoPLCIO)
        Me.Type = SourceIO.Type
        ' The source description is read with ProcessQueries False, so any query text is copied as
        ' it is rather than its evaluated value.
        Description(True) = SourceIO.Description(False)
        ConnectedTo = SourceIO.ConnectedTo
        RequiresTerminals = SourceIO.RequiresTerminals
        RequiredItemTag = SourceIO.RequiredItemTag
        ModuleBlock = SourceIO.ModuleBlock
        RequiredWireNumbers = SourceIO.RequiredWireNumbers
        RequiredLocation = SourceIO.RequiredLocation
        RequiredOwnerPLC = SourceIO.RequiredOwnerPLC
        ChannelName = SourceIO.ChannelName
        RequiredModuleName = SourceIO.RequiredModuleName
        RequiredJunctionBoxName = SourceIO.RequiredJunctionBoxName
        RequiredTerminals = SourceIO.RequiredTerminals
        RequiredLocationForConnectedItem = SourceIO.RequiredLocationForConnectedItem
        ' Adds a "GroupedIn" link to the source's parent system. The copy's AssociatedSystem can
        ' see this link only after ResetCashedValues clears the cached lookup.
        If SourceIO.ParentSystem IsNot Nothing Then LinkWith(SourceIO.ParentSystem, "GroupedIn", Nothing, True)
        'Copy all other property values
        For Each sPdef As VeltaNoPropertyDefinition In [Class].AllPropertyDefinitions.List
            If Not IsSystemIOProperty(sPdef.Name) Then
                sPdef.SetValue(Me, sPdef.GetValue(SourceIO, False), True, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Blanks only the typed I/O fields. Other property definitions and any "GroupedIn" link are
    ''' left as they are.
    ''' </summary>
    Public Sub ClearIOInfo()
        Description(True) = ""
        ConnectedTo = Nothing
        RequiresTerminals = False
        RequiredItemTag = ""
        ModuleBlock = Nothing
        RequiredWireNumbers = ""
        RequiredLocation = ""
        RequiredOwnerPLC = ""
        RequiredModuleName = ""
        ChannelName = ""
        RequiredJunctionBoxName = ""
        RequiredTerminals = ""
    End Sub
    Public Shared Function IsSystemIOProperty(ByVal PropertyName As String) As Boolean
        ' Matching trims the name and ignores case. For example, " required module " returns True,
        ' while "Required location for connected item" returns False.
        Select Case PropertyName.Trim.ToUpper
            Case "Description".ToUpper : Return True
            Case "Connected to".ToUpper : Return True
            Case "Requires terminals".ToUpper : Return True
            Case "Required item tag".ToUpper : Return True
            Case "Module block".ToUpper : Return True
            Case "Required wire numbers".ToUpper : Return True
            Case "Required Location".ToUpper : Return True
            Case "Required Owner PLC".ToUpper : Return True
            Case "Required Module".ToUpper : Return True
            Case "Name".ToUpper : Return True
            Case "Required Junction Box".ToUpper : Return True
            Case "Required Terminals".ToUpper : Return True
            Case Else : Return False
        End Select
    End Function
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As Global.System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' When the base reports False, this method returns False at once without touching the
        ' local cache. Otherwise it clears the flag, so the next AssociatedSystem read searches
        ' the links again.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _AssociatedSystemCashed = False
        Return True
    End Function
End Class
