''' <summary>
''' Models a group of connection points and keeps it tied to the connection port group it
''' represents, using relational links. The grouped points come from "GroupedIn" links and the
''' represented port group from "Represents" links, and both are cached in fields. Any link added to
''' or removed from this object's link cache clears both caches. MapWithConnectionPortGroup finds,
''' or if allowed creates, a port group in a parent work object and links it. It works through the
''' private CreateConnectionPortGroup, and the represented group is also reachable through the
''' "GETCONNECTIONPORTGROUP" query.
''' </summary>
Public Class VeltaNoConnectionPointGroup
    Inherits VeltaNoWorkObject


#Region "Constructors"
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)

    End Sub
    ''' <summary>
    ''' Returns straight after the base constructor if it reported a creation error, so no
    ''' child-added event is raised for a failed object; derived classes pass FromDerivedClass True
    ''' and the event is not raised here.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal ClassName As String = "Connection point group", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, Nothing, IsSystem, [ReadOnly], True, Nothing, False, Nothing)
        If Me.CreationError = True Then Return
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Cache for the represented port group; Nothing means unresolved, so each read repeats the
    ''' link lookup until one is found.
    ''' </summary>
    Private _RepresentedConnectionPortGroup As VeltaNoConnectionPortGroup
    Public Property RepresentedConnectionPortGroup() As VeltaNoConnectionPortGroup
        Get
            If _RepresentedConnectionPortGroup Is Nothing Then
                ' A stored "Represents" link in the FROM direction takes priority; only its first
                ' linked object is used, and it becomes Nothing here if that object is not a port
                ' group.
                Dim LinkedObjects As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "Represents")
                If LinkedObjects.Count > 0 Then
                    _RepresentedConnectionPortGroup = TryCast(LinkedObjects(0), VeltaNoConnectionPortGroup)
                Else
                    ' With no stored link, the group is inferred from its points: a point whose
                    ' represented port has an AssociatedIO yields that group as the one
                    ' represented.
                    If Me.GroupedConnectionPoints.Count > 0 Then
                        'On demande à chaque connection point si il represente une connection port 
                        'Si c'est le cas on crée automatiquement le lien entre le connection point group et le connection port group
                        For Each ConnectionPoint As VeltaNoConnectionPoint In Me.GroupedConnectionPoints.List
                            If ConnectionPoint.RepresentedConnectionPort IsNot Nothing Then
                                If ConnectionPoint.RepresentedConnectionPort.AssociatedIO IsNot Nothing Then
                                    ' Writing the link means later reads are answered by the
                                    ' lookup above; if several points qualify, each adds a link
                                    ' and the field keeps the last one found.
                                    Me.LinkWith(ConnectionPoint.RepresentedConnectionPort.AssociatedIO, "Represents", Nothing, True)
                                    _RepresentedConnectionPortGroup = ConnectionPoint.RepresentedConnectionPort.AssociatedIO
                                End If
                            End If
                        Next
                    End If
                End If

            End If
            Return _RepresentedConnectionPortGroup
        End Get
        Set(ByVal value As VeltaNoConnectionPortGroup)
            Select Case True
                ' The comparison calls the getter, so it can itself create a "Represents" link
                ' before anything else here runs.
                Case value Is RepresentedConnectionPortGroup

                Case value Is Nothing
                    'On efface tous les liens de type "represents" en provenance de ce node
                    Dim LinksToDelete As VeltaNoDictionary = Me.GetLinksWithObject(RepresentedConnectionPortGroup, VeltaNoRelationalLink.LinkDirections.NONE, "")
                    For Each LinkToDelete As VeltaNoRelationalLink In LinksToDelete.List
                        LinkToDelete.DeleteObject(True)
                    Next
                Case Else

            End Select
        End Set
    End Property

#Region "Flow through group"
    Private _CashedFlowThrough As Boolean
    Private _FlowThroughCashed As Boolean = False

    Public Property FlowThrough() As Boolean
        Get
            ' The setting is read once and cached; only cstVeltaNoTRUE counts as True, and any
            ' other stored text reads as False.
            If Me._FlowThroughCashed = False Then
                ' The stored text is compared with cstVeltaNoTRUE; for example, text equal to
                ' cstVeltaNoFALSE or any other value caches False.
                Dim Temp As String = Me.Class.PropertyDefinition("Flow Through", True).GetValue(Me, True)
                If Temp = VeltaNoObject.cstVeltaNoTRUE Then
                    Me._CashedFlowThrough = True
                Else
                    Me._CashedFlowThrough = False
                End If
                Me._FlowThroughCashed = True
            End If
            Return Me._CashedFlowThrough
        End Get
        Set(ByVal value As Boolean)
            ' Compares against the getter, which loads the cache first, so writing the same value
            ' stores nothing.
            If value = Me.FlowThrough Then
                Exit Property
            End If
            Select Case value
                Case True
                    Me.Class.PropertyDefinition("Flow Through", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.PropertyDefinition("Flow Through", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            ' Marks the cache stale so the next read reloads the value just written instead of the
            ' old one.
            Me._FlowThroughCashed = False
        End Set
    End Property
#End Region

#Region "Grouped connection point"
    Private _GroupedConnectionPointsCashed As Boolean = False
    Private _CashedGroupedConnectionPoints As VeltaNoDictionary
    Public ReadOnly Property GroupedConnectionPoints() As VeltaNoDictionary
        Get
            ' The list is built once and kept until AddToLinkCash or RemoveFromLinkCash clears the
            ' flag; ResetCashedValues does not clear it.
            If Me._GroupedConnectionPointsCashed = False Then
                Me._CashedGroupedConnectionPoints = New VeltaNoDictionary
                'Connection point liés par ce lien
                Dim LinkedObjects As List(Of VeltaNoObject) = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "GroupedIn")
                For Each ObjectToAdd As VeltaNoObject In LinkedObjects
                    Dim COP As VeltaNoConnectionPoint = TryCast(ObjectToAdd, VeltaNoConnectionPoint)
                    If COP IsNot Nothing Then
                        Me._CashedGroupedConnectionPoints.Add(COP, "")
                    End If
                Next
                Me._GroupedConnectionPointsCashed = True
            End If
            Return Me._CashedGroupedConnectionPoints
        End Get
    End Property
#End Region

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' The work ID is trimmed only for the blank test; for example, class "Connection point
            ' group" with work ID "K1" reads "Connection point group (K1)", and a blank ID gives
            ' just the class name.
            Dim WorkID As String = Me.WorkIDProperty.GetValue(Me, True).Trim
            If WorkID = "" Then
                Return Me.Class.Name
            Else
                Return Me.Class.Name & " (" & Me.WorkIDProperty.GetValue(Me, True) & ")"
            End If
        End Get
    End Property
    Public ReadOnly Property ParentWorkBlock() As VeltaNoWorkBlock
        Get
            ' Nothing when the parent is not a work block, which makes GetHighestConnectionPoint
            ' fail on its parent lookup.
            Return TryCast(Me.Parent(False), VeltaNoWorkBlock)
        End Get
    End Property

#Region "Connection point"
    Public Property DefaultConnectionPointNumber() As Integer
        Get
            ' A blank class setting counts as 2, so an unset class gives 2 default connection
            ' points.
            Dim ConnectionPointNumber As String = Me.Class.GetOverloadedSettingByName("Default connection point number")(True)
            If ConnectionPointNumber.Trim = "" Then
                ConnectionPointNumber = "2"
            End If
            Return CType(ConnectionPointNumber, Integer)
        End Get
        Set(ByVal value As Integer)
            Me.Class.GetOverloadedSettingByName("Default connection point number")(True) = value.ToString
        End Set
    End Property

#End Region

#End Region

    Public Function MapWithConnectionPortGroup(ByVal ParentWorkObject As VeltaNoWorkObject, ByVal ParentContextualLink As VeltaNoRelationalLink, Optional ByVal RaiseRefresh As Boolean = True, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As Boolean
        'Apres avoir créé le lien entre deux block dans un schéma électrique
        'le connection point group doit être lié au connection port group correspondant
        'Cette méthode évite de créer une incohérence entre le schéma PLC et le schéma électrique
        Dim _MapWithConnectionPortGroup As Boolean = True
        ' A group that already has, or can infer, its represented port group needs no further
        ' mapping and reports True.
        If Me.RepresentedConnectionPortGroup IsNot Nothing Then
            Return _MapWithConnectionPortGroup
        Else
            'On cherche un connection port group dans le parent workobject compatible avec ce connection point group
            Dim CompatibleConnectionPortGroup As VeltaNoConnectionPortGroup = ParentWorkObject.LinkWithCompatibleConnectionPortGroup(Me)
            If CompatibleConnectionPortGroup Is Nothing Then
                'On cherche si c'est possible de créer un connection port group dans ce work object, sans créer d'incohérence
                Dim CreateConnectionPortGroup As Boolean = False
                ' Cases are tested in order: a missing or blank catalogue ID, or an Override
                ' status, allows creation; otherwise an Undefined status is settled for the caller
                ' through the ByRef argument.
                Select Case True
                    Case ParentWorkObject.CatalogueIDProperty Is Nothing
                        CreateConnectionPortGroup = True
                    Case ParentWorkObject.CatalogueIDProperty.GetValue(ParentWorkObject, True).Trim = ""
                        CreateConnectionPortGroup = True
                    Case OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Override
                        CreateConnectionPortGroup = True
                    Case OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined
                        ' Only the exact class "Connection point group" becomes Override, and
                        ' nothing is created in this call; any other class becomes Expand and the
                        ' call returns False. For example, a class named "PLC IO in" on a
                        ' catalogued parent returns False with Expand, while an Expand status
                        ' passed in creates nothing and returns True.
                        Select Case Me.Class.Name = "Connection point group"
                            Case True
                                OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Override
                            Case Else
                                OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Expand
                                _MapWithConnectionPortGroup = False
                        End Select
                End Select
                If CreateConnectionPortGroup = True Then
                    'Il est possible de créer un connection port group
                    Dim NewConnectionPortGroup As VeltaNoConnectionPortGroup = Me.CreateConnectionPortGroup(ParentWorkObject, RaiseRefresh)
                    Me.LinkWith(NewConnectionPortGroup, "Represents", ParentContextualLink, True)
                    ' The parent's cached values are reset down to its children so they pick up
                    ' the new port group and link.
                    Me.Parent(False).ResetCashedValues(True, Nothing)
                End If
            End If
            Return _MapWithConnectionPortGroup
        End If
    End Function

    Private Function CreateConnectionPortGroup(ByVal ParentWorkObject As VeltaNoWorkObject, Optional ByVal RaiseRefresh As Boolean = True) As VeltaNoConnectionPortGroup
        Dim NewConnectionPortGroup As VeltaNoConnectionPortGroup = Nothing
        ' A PLC IO subclass gets an "I-O" work object from the factory, cast to a port group and
        ' typed with this class's name; any other class gets a plain port group named after this
        ' class that inherits its FlowThrough setting.
        If Me.Class.IsSubClassOf("PLC IO", True) Then
            NewConnectionPortGroup = CType(VeltaNoWorkObject.CreateNewWorkObject(ParentWorkObject, "I-O", Nothing, False), VeltaNoConnectionPortGroup)
            NewConnectionPortGroup.Type = Me.Class.Name
        Else
            NewConnectionPortGroup = New VeltaNoConnectionPortGroup(ParentWorkObject, "Connection port group", Me.Class.Name, Me.FlowThrough, False, False, Not RaiseRefresh, Nothing)
        End If
        Return NewConnectionPortGroup
    End Function


    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reset reports False, this returns False early and leaves the represented
        ' group cached.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        Me._RepresentedConnectionPortGroup = Nothing
        Return True
    End Function
    Public Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        MyBase.AddToLinkCash(LinkToAdd)
        ' Link changes can alter both the "Represents" and "GroupedIn" results, so both caches are
        ' invalidated.
        Me._RepresentedConnectionPortGroup = Nothing
        Me._GroupedConnectionPointsCashed = False
    End Sub
    Public Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        MyBase.RemoveFromLinkCash(LinkToRemove)
        ' Same invalidation as AddToLinkCash, for removed links.
        Me._RepresentedConnectionPortGroup = Nothing
        Me._GroupedConnectionPointsCashed = False
    End Sub

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETCONNECTIONPORTGROUP"
                ' The result list holds at most one object, the represented port group, and is
                ' empty when none is found.
                QueryResult.ResultList = Me.GetConnectionPortGroup
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetConnectionPortGroup() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        If Me.RepresentedConnectionPortGroup IsNot Nothing Then
            ResultList.Add(Me.RepresentedConnectionPortGroup)
        End If
        Return ResultList
    End Function

    ''' <summary>
    ''' Retourne le connection point le plus haut de ce group. Cette méthode est utilisée pour placer le connection port group dans les blocks électriques.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHighestConnectionPoint() As VeltaNoConnectionPoint
        ' Picks the point with the largest Y in the top-level graphical element's coordinates;
        ' ties keep the first one seen, and the result is Nothing when no point has a Y above 0.
        Dim ConnectionPoint As VeltaNoConnectionPoint = Nothing
        Dim LocalMaxY As Integer = 0
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In Me.GroupedConnectionPoints.List
            If CurrentConnectionPoint.Location(Me.ParentWorkBlock.TopLevelParentGraphicalElement, False, True, 0).Y > LocalMaxY Then
                ConnectionPoint = CurrentConnectionPoint
                LocalMaxY = CurrentConnectionPoint.Location(Me.ParentWorkBlock.TopLevelParentGraphicalElement, False, True, 0).Y
            End If
        Next
        Return ConnectionPoint
    End Function

#Region "Public methods"
    ''' <summary>
    ''' Delete relationals links and delete graphical link that represents the object on the screen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeleteFromBlockGenerationProcess()
        ' Calls the base deletion directly with refresh on, no confirmation and the system-object
        ' override set, so this class's prompt and the deletion of grouped points are bypassed.
        MyBase.DeleteObject(True, False, True, False)
    End Sub

    ''' <summary>
    ''' Delete relationals links and delete this object
    ''' </summary>
    ''' <param name="RaiseRefresh"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' The prompt appears whatever ConfirmationMessage says; only "YES" deletes the grouped
        ' points, each with refresh and no confirmation of its own.
        If Me.Session.ShowMessage(Me.Session.Messages.GetMessage("VeltaNoConnectionPointGroup_DeleteObject")) = "YES" Then
            'Delete grouped connection points
            For Each ConnectionPoint As VeltaNoConnectionPoint In Me.GroupedConnectionPoints.List
                ConnectionPoint.DeleteObject(True, False, False, False)
            Next
        End If
        ' The group itself is deleted whatever the answer, and DeleteFromCutOperation is always
        ' passed on as False.
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)

    End Sub

    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        ' The first-level label is always the short form of DisplayedLabel.
        Return Me.DisplayedLabel(False)
    End Function

#End Region

End Class
