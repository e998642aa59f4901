' Represents a relation from a source object to a destination object. The relation can follow a
' cardinality rule and can sit under another link as its contextual link. The common parent is
' worked out lazily from the two endpoints' hierarchical paths, and Parent, RootObject,
' Environment, SystemOwner and the configuration tools used for revisions and options all build on
' it. Persistence runs in two phases: LoadFromStream stores raw IDs, then
' ProcessReferencesAfterLoad swaps them for loaded objects and clears them. SaveToFile and
' MakeObjectSnapShot write the fields in the exact order the readers consume them. Copying follows
' a similar split: references are remapped to copied or external objects, or raw IDs are carried
' forward when the source link was never resolved.
Imports System.IO
Imports System.Windows.Forms

Public Class VeltaNoRelationalLink
    Inherits VeltaNoBaseObject
    ''' <summary>
    ''' Underlying values are TO = 0, FROM = 1 and NONE = 2. Both is an alias of NONE and
    ''' FirstObjectToSecondObject is an alias of FROM, so each alias compares equal to its target.
    ''' ApplyCardinalityRule queries NONE for every link on an object, FROM for a source's outgoing
    ''' links and TO for a destination's incoming links.
    ''' </summary>
    Public Enum LinkDirections
        [TO]
        FROM
        NONE
        Both = NONE
        FirstObjectToSecondObject = FROM
    End Enum

    Private _CommonParentEvaluated As Boolean
    ''' <summary>
    ''' Position of this link in the destination's relation dictionary. It is refreshed from the
    ''' destination on save and on snapshot, and handed to SetLoadedLink on load so the link is
    ''' reinserted at the same position.
    ''' </summary>
    Private _DestinationDictionaryIndex As Integer
    ''' <summary>
    ''' Position of this link in the source's relation dictionary, refreshed and reused in the same
    ''' way as the destination index.
    ''' </summary>
    Private _SourceDictionaryIndex As Integer
    ''' <summary>
    ''' Links created with this link as their contextual link. DeleteObject and
    ''' ResetValidationStatus cascade into them.
    ''' </summary>
    Private _SubContextualLinks As New VeltaNoDictionary
    ''' <summary>
    ''' The link this one depends on. When it becomes invalid and deleted, IsValid marks this link
    ''' deleted as well.
    ''' </summary>
    Private _ContextualLink As VeltaNoRelationalLink
    ''' <summary>
    ''' The raw ID fields below hold unresolved references between LoadFromStream and
    ''' ProcessReferencesAfterLoad. They are also copied verbatim by
    ''' ProcessReferencesAfterReadBasicValues for unresolved links, so SaveToFile can write them
    ''' back unchanged.
    ''' </summary>
    Private _DestinationID As String
    Private _SourceID As String
    Private _CommonParentID As String
    Private _CardinalityRuleID As String
    Private _SubContextualLinkIDs As List(Of String)
    Private _ContextualLinkID As String

    ''' <summary>
    ''' Leaves source, destination and rule empty. In this class those are otherwise set only
    ''' through the property setters, the constructor below, loading, copying and snapshot reading.
    ''' </summary>
    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The order matters here. Both endpoints must be set before the rule lookup, whose warning
    ''' reads both labels. The common parent must exist before instance ID, context and revision
    ''' assignment. Cardinality enforcement comes last because it may delete competing links that
    ''' already exist.
    ''' </summary>
    Sub New(ByVal SourceObject As VeltaNoObject,
            ByVal DestinationObject As VeltaNoObject,
            Optional ByVal CardinalityRuleName As String = "",
            Optional ByVal ContextualLink As VeltaNoRelationalLink = Nothing,
            Optional ByVal ApplyCardinalityRules As Boolean = True)

        MyBase.New(False, False, "")
        ' Stops if the base constructor already flagged a creation error.
        If CreationError Then Exit Sub

        'Assign Source and Destination
        If SourceObject Is Nothing Or DestinationObject Is Nothing Then
            ' A link needs both ends. Without them nothing else is initialised and the caller sees
            ' CreationError.
            _CreationError = True
            Exit Sub
        End If

        ' The Source setter skips SetParent because Destination is still Nothing; only the
        ' Destination assignment that follows computes the common parent.
        Source = SourceObject
        Destination = DestinationObject

        ' A blank name leaves the link without a rule. An unknown name shows a warning and still
        ' creates the link without a rule.
        SetCardinalityRule(CardinalityRuleName)

        ' Reading Parent computes the common ancestor lazily. When the endpoints share no
        ' ancestor, the link gets no instance ID, context or revision assignment.
        If Not Parent Is Nothing Then
            _InstanceID = Parent.InstanceID
            ' SetContext clears _CommonParent, so the next Parent access recomputes it rather than
            ' reusing the value just read.
            SetContext(Parent.RootObject)
        End If

        If Not ContextualLink Is Nothing Then
            _ContextualLink = ContextualLink
            ' Registering with the contextual link lets deletion and validation reset on that link
            ' cascade down to this one.
            Me.ContextualLink.SubContextualLinks.Add(Me, "")
        End If

        If Not Parent Is Nothing Then
            ' Tools come from the root object of the common parent and are used to tie the new
            ' link to the current revision and the active leaf options.
            Dim Tools As VeltaNoConfigurationTools = Parent.RootObject.ConfigurationTools(Nothing, False)
            AssignToCurrentRev(Tools)
            AssignToActiveLeafOptions(Tools, True)
        End If

        ' Passing ApplyCardinalityRules = False keeps every existing link on both endpoints
        ' untouched.
        If ApplyCardinalityRules Then ApplyCardinalityRule(False)
    End Sub

    Private Sub SetCardinalityRule(CardinalityRuleName As String)
        ' The rule is looked up in the source's environment only. A blank name or a missing
        ' environment skips the lookup silently.
        If CardinalityRuleName.Trim <> "" AndAlso Not Source.Environment(True) Is Nothing Then
            Dim Rule As VeltaNoCardinalityRule = Source.Environment(True).GetCardinalityRuleByName(CardinalityRuleName)
            If Not Rule Is Nothing Then
                _CardinalityRule = Rule
            Else
                Session.ShowMessage("Cardinality rule '" & CardinalityRuleName & "' can't be found for relation between '" & Source.DisplayedLabel(False) & "' and '" & Destination.DisplayedLabel(False) & "'.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prefers the source's project and falls back to the destination, so a link with only one end
    ''' still reports a project.
    ''' </summary>
    Public Overrides ReadOnly Property Project As VeltaNoProject
        Get
            If Not _Source Is Nothing Then
                Return _Source.Project
            ElseIf Not _Destination Is Nothing Then 'it is possible to have a relation with only 1 hand for instance for sketch to 3D curve.
                Return _Destination.Project
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter only stores the reference and, once both ends are set, recomputes the common
    ''' parent. It does not register the link in the destination's own link list. Assigning the same
    ''' instance again returns before any recomputation.
    ''' </summary>
    Public Property Destination As VeltaNoObject
        Get
            Return _Destination
        End Get
        Set(ByVal Value As VeltaNoObject)
            'Don't add it to destination list of links if it's already there
            If _Destination Is Value Then Exit Property
            _Destination = Value
            If Not Source Is Nothing Then
                SetParent()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mirrors Destination: it stores the reference and calls SetParent only when Destination is
    ''' already set. It does not touch the source's link list.
    ''' </summary>
    Public Property Source As VeltaNoObject
        Get
            Return _Source
        End Get
        Set(ByVal Value As VeltaNoObject)
            'Don't add it to Source list of links if it's already there
            If _Source Is Value Then Exit Property
            _Source = Value
            If Not Destination Is Nothing Then
                SetParent()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Once calculated, the cached standard result is returned for any argument values until
    ''' ResetValidationStatus clears the flag. Otherwise the contextual link is checked first, then
    ''' the ordered cases below, and the final answer comes from the base property.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid(Optional FullConf As Boolean = False, Optional WithoutOverload As Boolean = False) As Boolean
        Get
            If _StandardValidationCalculated Then Return _StandardIsValid

            ' An invalid contextual link makes this link invalid and caches that result. If the
            ' contextual link is also deleted, this link deletes itself.
            If Not ContextualLink Is Nothing AndAlso Not ContextualLink.IsValid(False, False) Then
                _StandardIsValid = False
                _StandardValidationCalculated = True
                If ContextualLink.IsDeleted Then
                    ' Undo state is saved before IsDeleted is set, so the saved state precedes the
                    ' change.
                    SaveObjectForUndo(False)
                    IsDeleted = True
                    Return False
                End If
                Return False
            End If

            Select Case True
                ' Select Case True tests cases top-down. These null and error checks must stay
                ' first, because the next case calls _Destination.GetType and would fail on
                ' Nothing.
                Case _IsDeleted, _Source Is Nothing, _Destination Is Nothing, CreationError
                    _StandardIsValid = False
                ' This is an exact type check, so a subclass of VeltaNoRevision as destination goes
                ' through the normal test.
                Case _Destination.GetType Is GetType(VeltaNoRevision)
                    'Link with revision are always valid.
                    _StandardIsValid = True
                ' Reached only for a live link whose destination is not exactly VeltaNoRevision;
                ' the detailed test decides.
                Case Not VeltaNoValidationTest(FullConf)
                    _StandardIsValid = False
                Case Else
                    _StandardIsValid = True
            End Select
            ' The base property receives FullConf and WithoutOverload and produces the value
            ' returned, with _StandardIsValid already set above.
            Return MyBase.IsValid(FullConf, WithoutOverload)
        End Get
    End Property

    ''' <summary>
    ''' Picks the configuration tools that govern this link. If an endpoint belongs to a system
    ''' other than the common parent's, that system's child tools are used, or the parent's tools
    ''' when the system defines none. The source side is checked before the destination side. For
    ''' example, with the source in system S1 and the common parent in S0,
    ''' S1.ChildConfigurationTools is returned when it is set.
    ''' </summary>
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            Dim Tools As VeltaNoConfigurationTools
            'Determine the parent object instance owner
            If Source Is Nothing OrElse Destination Is Nothing OrElse Parent Is Nothing Then Return Nothing
            Select Case True
                Case Not Source.SystemOwner Is Nothing AndAlso Not Parent.SystemOwner Is Source.SystemOwner
                    'Source and destination cannot be left hanging at context level surface. 
                    ' Linkage should be at the top level or at same level in structure
                    If Source.SystemOwner.ChildConfigurationTools Is Nothing Then
                        'set or define tools
                        Tools = Parent.ConfigurationTools(Me, False)
                    Else
                        ' Reached only when the source's system differs from the common parent's
                        ' system and already has child tools.
                        Tools = Source.SystemOwner.ChildConfigurationTools
                    End If
                Case Not Destination.SystemOwner Is Nothing AndAlso Not Parent.SystemOwner Is Destination.SystemOwner
                    If Destination.SystemOwner.ChildConfigurationTools Is Nothing Then
                        'set or define tools
                        Tools = Parent.ConfigurationTools(Me, False)
                    Else
                        ' The same rule applied to the destination, reached only when the source
                        ' side did not match.
                        Tools = Destination.SystemOwner.ChildConfigurationTools
                    End If
                Case Not Parent Is Nothing
                    ' Both endpoints sit in the parent's system or in none, so the parent's tools
                    ' apply, with this link as the caller.
                    Tools = Parent.ConfigurationTools(Me, False)
                Case Else
                    Tools = Nothing
            End Select
            Return Tools
        End Get
    End Property

    ''' <summary>
    ''' Returns the lazily computed common ancestor of source and destination. Assignments are
    ''' ignored, and FullConf has no effect. When no common ancestor exists, SetParent runs again on
    ''' every read, because _CommonParent stays Nothing.
    ''' </summary>
    Public Overrides Property Parent(Optional FullConf As Boolean = False) As VeltaNoObject
        Get
            If _CommonParent Is Nothing Then SetParent()
            Return _CommonParent
        End Get
        Set(ByVal value As VeltaNoObject)

        End Set
    End Property
    ''' <summary>
    ''' Reports only this link's own change flag.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectHasChanged As Boolean
        Get
            If _ObjectHasChanged Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Value as last refreshed by SaveToFile or MakeObjectSnapShot, or as read on load.
    ''' </summary>
    Public ReadOnly Property DestinationDictionaryIndex As Integer
        Get
            Return _DestinationDictionaryIndex
        End Get
    End Property
    Public ReadOnly Property SourceDictionaryIndex As Integer
        Get
            Return _SourceDictionaryIndex
        End Get
    End Property
    Public ReadOnly Property CardinalityRule As VeltaNoCardinalityRule
        Get
            Return _CardinalityRule
        End Get
    End Property
    Private ReadOnly Property SubContextualLinks As VeltaNoDictionary
        Get
            Return _SubContextualLinks
        End Get
    End Property
    Private ReadOnly Property ContextualLink As VeltaNoRelationalLink
        Get
            Return _ContextualLink
        End Get
    End Property

    ''' <summary>
    ''' Always asks the parent with LoadIfEmpty = True, whatever argument is passed; without a
    ''' common parent there is no environment.
    ''' </summary>
    Public Overrides ReadOnly Property Environment(Optional LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            If Not Parent Is Nothing Then
                Return Parent.Environment(True)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Computes the common parent if needed and returns its root; without a common parent the link
    ''' has no root.
    ''' </summary>
    Public Overrides ReadOnly Property RootObject As VeltaNoObject
        Get
            If _CommonParent Is Nothing Then SetParent()
            If _CommonParent Is Nothing Then Return Nothing
            Return _CommonParent.RootObject
        End Get
    End Property
    ''' <summary>
    ''' Endpoints in the same system yield that system. Otherwise the common parent's system is
    ''' used. Nothing means the link crosses out of any system. For example, with the source in S1,
    ''' the destination in S2 and a common parent owned by S0, S0 is returned.
    ''' </summary>
    Public Overrides ReadOnly Property SystemOwner As VeltaNoSystem
        Get
            If Source Is Nothing OrElse Destination Is Nothing Then
                Return Nothing
            Else
                If Source.SystemOwner Is Destination.SystemOwner Then
                    Return Source.SystemOwner
                Else
                    If Not Parent Is Nothing Then
                        If Not Parent.SystemOwner Is Nothing Then
                            Return Parent.SystemOwner
                        End If
                    End If
                    'This links is passing outside the system
                    Return Nothing
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' System links, invalid links, links in a package environment and links whose revision is
    ''' locked are left untouched. Without a context object the link is simply flagged deleted. With
    ''' one, the editable copy for the current revision and options is removed from the current
    ''' options, both endpoints' caches are reset, and sub-contextual links are deleted recursively.
    ''' </summary>
    Public Overridable Sub DeleteObject(Optional RaiseRefresh As Boolean = True)
        If IsSystem Then Exit Sub
        If Not IsValid Then Exit Sub
        If Not RootObject Is Nothing AndAlso RootObject.Environment(True).IsPackage Then Exit Sub
        If Not RootObject Is Nothing AndAlso IsObjectRevisionLocked(RootObject.ConfigurationTools(Nothing, False), False) = RevisionLockStatuses.Locked Then Exit Sub
        ' May be a clone created for the current revision or options rather than this instance.
        Dim ObjectToDelete As VeltaNoBaseObject = GetEditableObject()

        If ContextObject Is Nothing Then
            IsDeleted = True
        Else
            ' This link is passed as the second argument alongside the context's tools.
            ObjectToDelete.RemoveFromCurrentOptions(ContextObject.ConfigurationTools(Nothing, False), Me)

            If Not Source Is Nothing Then
                Source.ResetCashedValues(False, Nothing)
            End If
            If Not Destination Is Nothing Then
                Destination.ResetCashedValues(False, Nothing)
            End If
            'Delete Subcontextual links
            For Each SubLink As VeltaNoRelationalLink In SubContextualLinks.List
                SubLink.DeleteObject(RaiseRefresh)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Without a context object the link edits itself. Otherwise it first obtains the object for
    ''' the current revision and then, from that, the object for the active options. Nothing is
    ''' returned when the revision step yields no link, or when either result is not a
    ''' VeltaNoRelationalLink.
    ''' </summary>
    Public Function GetEditableObject() As VeltaNoRelationalLink
        'Make sure revision locking has already been carried out earlier
        If ContextObject Is Nothing Then Return Me
        Dim Tools As VeltaNoConfigurationTools = ContextObject.ConfigurationTools(Nothing, False)
        Dim RevObject As VeltaNoRelationalLink = TryCast(GetOrCreateObjectBornedForCurrentRev(Tools, False), VeltaNoRelationalLink)
        If Not RevObject Is Nothing Then
            Return TryCast(RevObject.GetorCreateObjectBornedForActiveOptions(Tools, False), VeltaNoRelationalLink)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Gets or creates the revision object through the two-argument overload. When that produces a
    ''' different instance, the copy's matching endpoint is redirected from OriginalObject to
    ''' ClonedObject.
    ''' </summary>
    Public Overloads Function GetOrCreateObjectBornedForCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, ByVal ClonedObject As VeltaNoObject, ByVal OriginalObject As VeltaNoObject, Optional ForceCloning As Boolean = False) As VeltaNoBaseObject
        Dim CurrentRevObject As VeltaNoRelationalLink = GetOrCreateObjectBornedForCurrentRev(ContextualConfigurationTools, ForceCloning)
        If Not CurrentRevObject Is Me Then
            AssignToClonedSourceAndOrDestination(CurrentRevObject, ClonedObject, OriginalObject)
        End If
        Return CurrentRevObject
    End Function

    ''' <summary>
    ''' Same redirection as the revision overload, applied to the object produced for the active
    ''' options.
    ''' </summary>
    Public Overloads Function GetorCreateObjectBornedForActiveOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, ByVal ClonedObject As VeltaNoObject, ByVal OriginalObject As VeltaNoObject, Optional ForceCloning As Boolean = False) As VeltaNoBaseObject
        Dim ActiveOptionsObject As VeltaNoRelationalLink = MyBase.GetorCreateObjectBornedForActiveOptions(ContextualConfigurationTools, ForceCloning)
        If Not ActiveOptionsObject Is Me Then
            AssignToClonedSourceAndOrDestination(ActiveOptionsObject, ClonedObject, OriginalObject)
        End If
        Return ActiveOptionsObject
    End Function

    ''' <summary>
    ''' Replaces whichever end of the cloned link equals OriginalObject and registers the clone in
    ''' ClonedObject's link list at the index the original end used for this link. For example, if
    ''' source A holds this link at index 2, the clone is added to A' at index 2. If OriginalObject
    ''' matches neither end, the clone is left unchanged.
    ''' </summary>
    Private Sub AssignToClonedSourceAndOrDestination(ClonedLink As VeltaNoRelationalLink, ClonedObject As VeltaNoObject, OriginalObject As VeltaNoObject)
        ' With both arguments Nothing there is nothing to redirect.
        If ClonedObject Is Nothing AndAlso OriginalObject Is Nothing Then Exit Sub
        Select Case True
            Case OriginalObject Is Source
                ClonedLink._Source = ClonedObject
                If Not ClonedLink._Source Is Nothing Then
                    ClonedLink._Source.AddToLinkedObjects(ClonedLink, OriginalObject.GetDictionaryIndexforRelation(Me))
                End If
            Case OriginalObject Is Destination
                ClonedLink._Destination = ClonedObject
                If Not ClonedLink._Destination Is Nothing Then
                    ClonedLink._Destination.AddToLinkedObjects(ClonedLink, OriginalObject.GetDictionaryIndexforRelation(Me))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the opposite end, or Nothing for an object that is neither end. For a link from an
    ''' object to itself, the same object comes back.
    ''' </summary>
    Public Function GetLinkedObject(ByVal InputObject As VeltaNoObject) As VeltaNoObject
        Select Case True
            Case InputObject Is _Source
                Return _Destination
            Case InputObject Is _Destination
                Return _Source
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' A link contributes only itself to a sub-object collection and never recurses. It is skipped
    ''' when it is deleted, already present by ID, filtered out by ValidObjectsOnly, or when its
    ''' source is missing or deleted. RootObject, ForSave and FullConf do not affect the result.
    ''' </summary>
    Public Overrides Function GetSubObjectsCollection(RootObject As VeltaNoObject, Optional ByVal SubObjectsCollection As VeltaNoDictionary = Nothing, Optional ByVal ValidObjectsOnly As Boolean = False, Optional ByVal ForSave As Boolean = False, Optional ByVal FullConf As Boolean = False) As VeltaNoDictionary

        If SubObjectsCollection Is Nothing Then
            SubObjectsCollection = New VeltaNoDictionary
        End If
        If ValidObjectsOnly Then
            If Not IsValid Then Return SubObjectsCollection
        End If
        If Not IsDeleted And Not SubObjectsCollection.ContainsKey(ID) Then
            If Not Source Is Nothing AndAlso Not Source.IsDeleted Then 'To avoid Save failing for instance in ReGening links that have not been destroyed when linked objects were destroyed
                SubObjectsCollection.Add(Me, "")
            End If
        End If
        Return SubObjectsCollection
    End Function

    ''' <summary>
    ''' True only when the IDs of both endpoints are keys of the list; one end alone is not enough.
    ''' </summary>
    Public Function AreLinkedObjectsInCollection(ByVal ObjectList As VeltaNoDictionary) As Boolean
        If ObjectList Is Nothing Then Return False
        If ObjectList.ContainsKey(_Source.ID) And ObjectList.ContainsKey(_Destination.ID) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The two ByRef sets are shared across the whole recursion and keyed by ObjectUndoID. A link
    ''' already reset returns at once, which stops cycles through contextual and sub-contextual
    ''' links. This method only reads the cached-reset set when deciding whether an endpoint's
    ''' cached links still need resetting.
    ''' </summary>
    Public Overrides Sub ResetValidationStatus(Optional ByRef ObjectsWithCashedResetSoFar As HashSet(Of String) = Nothing, Optional ByRef ObjectsWithValidationStatusResetSoFar As HashSet(Of String) = Nothing)
        If ObjectsWithCashedResetSoFar Is Nothing Then ObjectsWithCashedResetSoFar = New HashSet(Of String)
        If ObjectsWithValidationStatusResetSoFar Is Nothing Then ObjectsWithValidationStatusResetSoFar = New HashSet(Of String)
        If ObjectsWithValidationStatusResetSoFar.Contains(ObjectUndoID) Then Exit Sub
        ObjectsWithValidationStatusResetSoFar.Add(ObjectUndoID)
        _StandardValidationCalculated = False
        ' Clearing the cached result forces IsValid to recompute on its next call.
        _CommonParentEvaluated = False
        For Each SubLink As VeltaNoRelationalLink In SubContextualLinks.List
            SubLink.ResetValidationStatus(ObjectsWithCashedResetSoFar, ObjectsWithValidationStatusResetSoFar)
        Next
        If Not Source Is Nothing Then
            If Not ObjectsWithCashedResetSoFar.Contains(Source.ObjectUndoID) Then Source.ResetCachedLinksAndObjects(Nothing)
        End If
        If Not Destination Is Nothing Then
            If Not ObjectsWithCashedResetSoFar.Contains(Destination.ObjectUndoID) Then Destination.ResetCachedLinksAndObjects(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Clears _CommonParent first, so a failed search leaves it Nothing and returns False. It walks
    ''' the destination's path from its last entry back to its first and takes the first entry whose
    ''' ID is also in the source's path. For example, with paths [Root, A, B] and [Root, A, C],
    ''' index 2 (C) is not in the source path and index 1 (A) is, so A becomes the common parent.
    ''' </summary>
    Private Function SetParent() As Boolean
        Dim ParentPath As VeltaNoDictionary
        _CommonParent = Nothing
        If Source Is Nothing Or Destination Is Nothing Then Return False
        ParentPath = Source.HierarchicalPathByObjects(Nothing)
        'Find the common parent
        'Use the fact the DictionaryList is sorted to avoid to look for the common parent from the root
        Dim DestinationAscendantsDictionary As VeltaNoDictionary = Destination.HierarchicalPathByObjects(Nothing)

        For Ind As Integer = DestinationAscendantsDictionary.List.Count - 1 To 0 Step -1
            Dim Parent As VeltaNoBaseObject = DestinationAscendantsDictionary.List.Item(Ind)
            If ParentPath.ContainsKey(Parent.ID) Then
                'We have found the common parent
                _CommonParent = Parent
                Return True
            End If
        Next
        'We have not found the common parent
        Return False
    End Function

    ''' <summary>
    ''' A blank name matches every link. Otherwise the rule's name and the argument are compared
    ''' trimmed and case-insensitively, so "  layoutinstanceof " matches a rule named
    ''' "LayoutInstanceOf". A link without a rule matches only a blank name.
    ''' </summary>
    Public Function IsAssociatedToCardinalityRule(ByVal CardinalityRuleName As String) As Boolean
        If CardinalityRuleName.Trim = "" Then
            'No cardinality we assume this link it is part of the mian context of the relation
            Return True
        Else
            If CardinalityRule Is Nothing Then
                Return False
            Else
                If CardinalityRule.Name.Trim.ToUpper = CardinalityRuleName.Trim.ToUpper Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Expects both endpoints to be set, as the constructor guarantees. Objects that disallow
    ''' multiple links lose every other link returned for them. Then a rule side equal to "1"
    ''' removes competing links under the same rule name; any other value such as "N" imposes no
    ''' limit. With ForCopy, this link deletes itself instead of the existing one, so the original
    ''' relation is kept.
    ''' </summary>
    Public Sub ApplyCardinalityRule(Optional ForCopy As Boolean = False)

        If Not Source.AllowMultiLinks Then
            'Only one link is allowed check if link already exists and if so delete it
            For Each Link As VeltaNoRelationalLink In Source.GetLinksWithObject(Nothing, VeltaNoRelationalLink.LinkDirections.NONE, "").List
                ' The new link is itself in the returned list and must not delete itself here.
                If Link Is Me Then Continue For
                Link.DeleteObject()
            Next
        End If
        If Not Destination.AllowMultiLinks Then
            'Only one link is allowed check if link already exists and if so delete it
            For Each Link As VeltaNoRelationalLink In Destination.GetLinksWithObject(Nothing, VeltaNoRelationalLink.LinkDirections.NONE, "").List
                If Link Is Me Then Continue For
                Link.DeleteObject()
            Next
        End If

        If CardinalityRule Is Nothing Then Exit Sub

        ' For example, if the source already has link L1 under this rule and L2 is this new link:
        ' ForCopy = False deletes L1, while ForCopy = True deletes L2.
        If CardinalityRule.SourceCardinality = "1" Then
            'Only one output link is allowed check if link already exists and if so delete it
            For Each Link As VeltaNoRelationalLink In Source.GetLinksWithObject(Nothing, VeltaNoRelationalLink.LinkDirections.FROM, CardinalityRule.Name).List
                If Link Is Me Then Continue For
                If ForCopy Then
                    DeleteObject()
                Else
                    Link.DeleteObject()
                End If
            Next
        End If

        ' Same handling for the destination side, using the incoming direction TO.
        If CardinalityRule.DestinationCardinality = "1" Then
            'Only one input link is allowed check if link already exists and if so delete it
            For Each Link As VeltaNoRelationalLink In Destination.GetLinksWithObject(Nothing, VeltaNoRelationalLink.LinkDirections.TO, CardinalityRule.Name).List
                If Link Is Me Then Continue For
                If ForCopy Then
                    DeleteObject()
                Else
                    Link.DeleteObject()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A link never supersedes a cloned object.
    ''' </summary>
    Public Overrides Function Supersedes(ClonedObject As VeltaNoBaseObject) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Returns a new list, so callers can change it without altering the internal dictionary. The
    ''' elements are the same link instances.
    ''' </summary>
    Public Function GetSubContextualLinks() As List(Of VeltaNoRelationalLink)
        Dim LinkCollection As New List(Of VeltaNoRelationalLink)
        For Each Link As VeltaNoRelationalLink In SubContextualLinks.List
            LinkCollection.Add(Link)
        Next
        Return LinkCollection
    End Function

    ''' <summary>
    ''' Copy step run after the base values are read. SourceObject is the link being copied.
    ''' Resolved or contextual links remap every reference: first to the copied counterpart, else to
    ''' an external object with the same ID. Unresolved links instead carry their raw IDs and
    ''' indexes over for SaveToFile.
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ParentLogicalPath As VeltaNoDictionary, SourceObject As VeltaNoBaseObject, CopiedSourceObject As VeltaNoObject, CopiedObjectsCollection As VeltaNoCloningDictionary, ExternalObjectsCollection As VeltaNoDictionary, WithOptions As Boolean) As Boolean
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then Return False
        Dim SourceLink As VeltaNoRelationalLink = SourceObject
        If _LoadResolved Or Not SourceObject.ContextObject Is Nothing Then
            _CardinalityRule = SourceLink._CardinalityRule
            If CopiedObjectsCollection.ContainsKeyAsObject(SourceLink._Destination) Then
                _Destination = CopiedObjectsCollection.ItemByObject(SourceLink._Destination)
            Else
                ' Only external endpoints are registered in their link lists here, at index -1.
                ' Copied endpoints are assigned without that call.
                If ExternalObjectsCollection.ContainsKey(SourceLink._Destination.ID) Then
                    _Destination = ExternalObjectsCollection(SourceLink._Destination.ID, -1)
                    _Destination.AddToLinkedObjects(Me, -1)
                End If
            End If
            If CopiedObjectsCollection.ContainsKeyAsObject(SourceLink._Source) Then
                _Source = CopiedObjectsCollection.ItemByObject(SourceLink._Source)
            Else
                If ExternalObjectsCollection.ContainsKey(SourceLink._Source.ID) Then
                    _Source = ExternalObjectsCollection(SourceLink._Source.ID, -1)
                    _Source.AddToLinkedObjects(Me, -1)
                End If
            End If
            If _Source Is Nothing Or _Destination Is Nothing Then
                ' A copy missing either end is flagged deleted but reported as processed, so the
                ' surrounding copy continues.
                IsDeleted = True
                Return True
            End If
            _CommonParent = Nothing 'will find the newly copied parent when asked for it
            ' Sub-contextual links are remapped through the same copied or external collections.
            _SubContextualLinks = LoadVeltaNoDictionaryFromCopiedObjects(SourceLink._SubContextualLinks, CopiedObjectsCollection, ExternalObjectsCollection)
            If Not SourceLink._ContextualLink Is Nothing Then
                If CopiedObjectsCollection.ContainsKeyAsObject(SourceLink._ContextualLink) Then
                    _ContextualLink = CopiedObjectsCollection.ItemByObject(SourceLink._ContextualLink)
                Else
                    If ExternalObjectsCollection.ContainsKey(SourceLink._ContextualLink.ID) Then
                        _ContextualLink = ExternalObjectsCollection(SourceLink._ContextualLink.ID, -1)
                    End If
                End If
            End If
        Else
            _DestinationID = SourceLink._DestinationID
            _DestinationDictionaryIndex = SourceLink._DestinationDictionaryIndex
            _SourceID = SourceLink._SourceID
            _SourceDictionaryIndex = SourceLink._SourceDictionaryIndex
            _CommonParentID = SourceLink._CommonParentID
            _CardinalityRuleID = SourceLink._CardinalityRuleID
            _SubContextualLinkIDs = SourceLink._SubContextualLinkIDs
            _ContextualLinkID = SourceLink._ContextualLinkID
        End If
        Return True
    End Function

    ''' <summary>
    ''' A link lacking either end is not cloned and yields Nothing.
    ''' </summary>
    Public Overrides Function CreateClonedObjects(ClonedParentObject As VeltaNoBaseObject, CommonIdManager As VeltaNoCommonIDManager, ByRef ClonedObjectCollection As VeltaNoCloningDictionary, Purpose As VeltaNoClipBoard.CloningPurpose, CurrentInstanceID As String, TopinstanceDeclared As Boolean, RootObjectSaved As VeltaNoObject, ForCut As Boolean, WithOptions As Boolean, ByRef ExternalObjectsCollection As VeltaNoDictionary) As VeltaNoBaseObject
        If _Source Is Nothing Or _Destination Is Nothing Then Return Nothing
        Return MyBase.CreateClonedObjects(ClonedParentObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
    End Function

    ''' <summary>
    ''' False when the object disallows multiple links. With no rule the answer is True. Otherwise
    ''' the side the object occupies must have cardinality "N", so a rule with SourceCardinality "1"
    ''' returns False for the source. An object that is neither end gets True.
    ''' </summary>
    Public Function AdditionalLinkAllowed(ByVal LinkedObject As VeltaNoObject) As Boolean
        If Not LinkedObject.AllowMultiLinks Then Return False
        If CardinalityRule Is Nothing Then Return True
        Select Case True
            Case LinkedObject Is Source
                Return CardinalityRule.SourceCardinality = "N"
            Case LinkedObject Is Destination
                Return CardinalityRule.DestinationCardinality = "N"
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns the end lying outside the collection when exactly one end is inside it. With both
    ''' ends inside or both outside, Nothing is returned. For example, if only the source's ID is
    ''' present, the destination is returned.
    ''' </summary>
    Public Function GetExternallyLinkedObject(ByVal WorkObjectStructureCollection As VeltaNoDictionary) As VeltaNoObject
        Dim ExternalObject As VeltaNoObject = Nothing
        Select Case True
            Case WorkObjectStructureCollection.ContainsKey(Source.ID) And Not WorkObjectStructureCollection.ContainsKey(Destination.ID)
                ExternalObject = Destination
            Case WorkObjectStructureCollection.ContainsKey(Destination.ID) And Not WorkObjectStructureCollection.ContainsKey(Source.ID)
                ExternalObject = Source
        End Select
        Return ExternalObject
    End Function

    ''' <summary>
    ''' Reading this property has a side effect: a link missing either end is flagged deleted as
    ''' well as reported corrupted.
    ''' </summary>
    Public Overrides ReadOnly Property IsCorrupted As Boolean
        Get
            If _Source Is Nothing Or _Destination Is Nothing Then
                IsDeleted = True
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Registers this link in both endpoints' link caches; ParentObject is not used.
    ''' </summary>
    Public Overrides Sub AddToCashes(ParentObject As VeltaNoObject)
        Source.AddToLinkCash(Me)
        Destination.AddToLinkCash((Me))
    End Sub

    Public Overrides Sub RemoveFromCashes(ParentObject As VeltaNoObject)
        Source.RemoveFromLinkCash(Me)
        Destination.RemoveFromLinkCash((Me))
    End Sub

    ''' <summary>
    ''' When RefreshLink yields another instance, this link is removed from its own endpoints'
    ''' caches and the replacement is added to its endpoints' caches, and the replacement is
    ''' returned.
    ''' </summary>
    Public Overrides Function UpdateInCashes(ParentObject As VeltaNoObject) As VeltaNoBaseObject
        Dim UpdatedLink As VeltaNoRelationalLink = RefreshLink()
        If UpdatedLink Is Me Then Return Me
        RemoveFromCashes(ParentObject)
        UpdatedLink.AddToCashes(ParentObject)
        Return UpdatedLink
    End Function

    ''' <summary>
    ''' Delegates to GetFirstValidClonedSibbling with no argument; UpdateInCashes treats any result
    ''' other than Me as the replacement link.
    ''' </summary>
    Public Function RefreshLink() As VeltaNoRelationalLink
        Return GetFirstValidClonedSibbling(Nothing)
    End Function

    ''' <summary>
    ''' Recreates this relation with the mapped object in place of the source or, failing that, the
    ''' destination; the source mapping wins when both ends are mapped. Ends that are not
    ''' VeltaNoWorkObject cannot be mapped. The original link is deleted in every case, and the new
    ''' link, which may be Nothing, joins its sibling family.
    ''' </summary>
    Public Function CloneRelationOnMappedCatalogueItem(MappedObjects As Generic.Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject), NewContextualLink As VeltaNoRelationalLink) As VeltaNoRelationalLink
        Dim SourceObject As VeltaNoWorkObject = TryCast(Source, VeltaNoWorkObject)
        Dim DestinationObject As VeltaNoWorkObject = TryCast(Destination, VeltaNoWorkObject)
        Dim CardinalityRuleName As String = ""
        If Not CardinalityRule Is Nothing Then CardinalityRuleName = CardinalityRule.Name
        Dim NewLink As VeltaNoRelationalLink = Nothing
        Select Case True
            Case Not SourceObject Is Nothing AndAlso MappedObjects.ContainsKey(SourceObject)
                Dim NewObject As VeltaNoObject = MappedObjects(SourceObject)
                ' The rule name is carried over, and False is passed as the last argument along
                ' with the new contextual link.
                NewLink = NewObject.LinkWith(Destination, CardinalityRuleName, NewContextualLink, False)
            Case Not DestinationObject Is Nothing AndAlso MappedObjects.ContainsKey(DestinationObject)
                Dim NewObject As VeltaNoObject = MappedObjects(DestinationObject)
                NewLink = Source.LinkWith(NewObject, CardinalityRuleName, NewContextualLink, False)
        End Select
        'Get rid of original link
        DeleteObject(False)
        AddToSibblingFamily(NewLink)
        Return NewLink
    End Function

    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        'Change 31 to 36, set link with catalog sheet to the Symbol (block) object
        If Not CardinalityRule Is Nothing AndAlso
            (CardinalityRule.Name = "LayoutInstanceOf" Or CardinalityRule.Name = "LayoutReprentationOf") Then
            ' Only a destination that is a work object but not a layout block, and that has child
            ' layouts, is retargeted to its first child layout. The field is set directly, so no
            ' SetParent or link-list registration happens and _CommonParent keeps its previous
            ' value.
            Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(Destination, VeltaNoLayoutBlock)
            Dim WorkObject As VeltaNoWorkObject = TryCast(Destination, VeltaNoWorkObject)
            If LayoutBlock Is Nothing AndAlso Not WorkObject Is Nothing Then
                If WorkObject.ChildrenLayouts.Count > 0 Then
                    LayoutBlock = WorkObject.ChildrenLayouts.List(0)
                    _Destination = LayoutBlock
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ProcessedObjects, keyed by ObjectUndoID, stops repeat visits when bridge connection ports
    ''' reset back into this link. ResetObjectsSoFar then serves as the cached-reset set for
    ''' ResetValidationStatus, while a fresh validation set is started.
    ''' </summary>
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        If ProcessedObjects Is Nothing Then ProcessedObjects = New VeltaNoDictionary
        If ProcessedObjects.ContainsKey(ObjectUndoID) Then
            Exit Sub
        Else
            ProcessedObjects.Add(Me, ObjectUndoID)
        End If
        If TypeOf _Source Is VeltaNoBridgeConnectionPort Then
            _Source.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        End If
        If TypeOf _Destination Is VeltaNoBridgeConnectionPort Then
            _Destination.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        End If
        ResetValidationStatus(ResetObjectsSoFar, Nothing)
    End Sub
    ''' <summary>
    ''' Clears only this link's references; the endpoints' link lists are untouched. Afterwards
    ''' IsCorrupted flags the link deleted, and SaveToFile writes nothing for it.
    ''' </summary>
    Public Sub RemoveFromDataStructureScope()
        If Not _Source Is Nothing Then
            _Source = Nothing
        End If
        If Not _Destination Is Nothing Then
            _Destination = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Packages the original link's rule, then points this link at the packaged rule found under
    ''' the original rule's ID, updating both the reference and the stored rule ID. Nothing changes
    ''' when the original has no rule or the packaged rule is not found.
    ''' </summary>
    Public Overrides Sub SetDependenciesForPackage(PackagedObjects As VeltaNoDictionary, SourceBaseObject As VeltaNoBaseObject, Optional SourceObjectToPackage As VeltaNoWorkObject = Nothing)
        Dim SourceLink As VeltaNoRelationalLink = TryCast(SourceBaseObject, VeltaNoRelationalLink)
        If SourceLink Is Nothing Then Exit Sub
        If SourceLink.CardinalityRule Is Nothing Then Exit Sub
        PackagedObjects = SourceLink.CardinalityRule.Package(SourceObjectToPackage, PackagedObjects)
        Dim Cardinality As VeltaNoCardinalityRule = TryCast(PackagedObjects(SourceLink.CardinalityRule.ID, -1), VeltaNoCardinalityRule)
        If Not Cardinality Is Nothing Then
            _CardinalityRule = Cardinality
            _CardinalityRuleID = Cardinality.ID
        End If
    End Sub

    ''' <summary>
    ''' Clearing the cached common parent forces Parent and RootObject to recompute after a context
    ''' change.
    ''' </summary>
    Public Overrides Sub SetContext(ContextObject As VeltaNoObject)
        MyBase.SetContext(ContextObject)
        _CommonParent = Nothing
    End Sub

    ''' <summary>
    ''' Applies only to save and instantiation clones, and only when the original link's common
    ''' parent was cloned too. A base parent, with a blank instance ID, gives this link a blank
    ''' instance ID and a new sub-ID. An instance parent passes its instance ID on, and the original
    ''' ObjectID is kept.
    ''' </summary>
    Protected Overrides Sub SetIDsAfterClone(SourceObject As VeltaNoBaseObject, ParentObject As VeltaNoBaseObject, ClonedObjectCollection As VeltaNoCloningDictionary, CommonIDManager As VeltaNoCommonIDManager, Purpose As VeltaNoClipBoard.CloningPurpose, CurrentInstanceID As String, TopInstanceDeclared As Boolean)
        MyBase.SetIDsAfterClone(SourceObject, ParentObject, ClonedObjectCollection, CommonIDManager, Purpose, CurrentInstanceID, TopInstanceDeclared)
        If Purpose = VeltaNoClipBoard.CloningPurpose.ForSave OrElse Purpose = VeltaNoClipBoard.CloningPurpose.ForInstanciating Then
            Dim SourceLink As VeltaNoRelationalLink = TryCast(SourceObject, VeltaNoRelationalLink)
            If SourceLink Is Nothing Then Exit Sub
            Select Case True
                Case SourceLink.Parent Is Nothing
                    Exit Sub
                Case ClonedObjectCollection.ContainsKeyAsObject(SourceLink.Parent)
                    Dim ClonedParent As VeltaNoObject = TryCast(ClonedObjectCollection.ItemByObject(SourceLink.Parent), VeltaNoObject)
                    Select Case True
                        Case ClonedParent Is Nothing
                            Exit Sub
                        Case ClonedParent.InstanceID.Trim = ""
                            'parent is base
                            _InstanceID = "" 'This is probably temporary
                            _ObjectID = GenerateSubID()
                        Case Else
                            'parent is instance
                            _InstanceID = ClonedParent.InstanceID
                            _ObjectID = SourceLink.ObjectID
                    End Select
                Case Else
                    'parent is not going to be saved ignore it.
                    Exit Sub
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Accumulates tools into one dictionary, from the source first and then the destination; a
    ''' missing end is skipped.
    ''' </summary>
    Public Overrides Function GetHigherLevelConfigurationTools(Optional ByVal ConfigurationToolsFoundSoFar As VeltaNoDictionary = Nothing, Optional ByVal TopMostClonedObject As VeltaNoObject = Nothing) As VeltaNoDictionary
        If ConfigurationToolsFoundSoFar Is Nothing Then
            ConfigurationToolsFoundSoFar = New VeltaNoDictionary
        End If
        If Not Source Is Nothing Then ConfigurationToolsFoundSoFar = Source.GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar, TopMostClonedObject)
        If Not Destination Is Nothing Then ConfigurationToolsFoundSoFar = Destination.GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar, TopMostClonedObject)
        Return ConfigurationToolsFoundSoFar
    End Function

    ''' <summary>
    ''' The cases are tested in order. For example, a link owned by system S copied under a parent
    ''' in S returns True, while a parent with no system returns False. While
    ''' VeltaNoGraphicalGrouping.IsImplementing is set, any link with a system owner returns True
    ''' before the new parent's system is compared.
    ''' </summary>
    Public Overrides Function WillObjectShareSameParentSystemAfterCopy(NewParentObject As VeltaNoBaseObject) As Boolean
        Select Case True
            Case NewParentObject Is Nothing
                Return False 'Will not be copied Anywhere
            Case SystemOwner Is Nothing
                Return False ' Will be the case when the link ns in model or package
            Case VeltaNoGraphicalGrouping.IsImplementing
                Return True 'Always copy links to different cut system as explode
            Case NewParentObject.SystemOwner Is Nothing
                Return False 'Will be the case when the link will be passed outisde of the system to Model or package
            Case NewParentObject.SystemOwner Is SystemOwner
                Return True ' Will move in existing or create a new sybsystem with the link inide.
            Case Else
                Return False 'link will ontain object in other system at a higher level
        End Select
    End Function

    Public Overrides Function SaveToFile(ByRef Writer As BinaryWriter) As Boolean
        ' Returning here happens before the base writes anything, so a link with a missing or
        ' deleted end leaves no bytes in the stream.
        If Source Is Nothing Or Destination Is Nothing Then Return False
        If Source.IsDeleted Or Destination.IsDeleted Then Return False
        If Not MyBase.SaveToFile(Writer) Then Return False
        ' Field order is destination ID, destination index, source ID, source index, common parent
        ' ID, rule ID, sub-contextual links and contextual link ID. LoadFromStream reads exactly
        ' this order.
        If _LoadResolved Or Not ContextObject Is Nothing Then
            If Not _Destination Is Nothing Then
                _DestinationDictionaryIndex = Destination.GetDictionaryIndexforRelation(Me) 'Needs to be done here because LinkedToObjectList may not always contain the object when it is loaded
                Writer.Write(_Destination.ID)
            Else
                Writer.Write("")
            End If
            Writer.Write(_DestinationDictionaryIndex)
            If Not _Source Is Nothing Then
                _SourceDictionaryIndex = Source.GetDictionaryIndexforRelation(Me) 'Needs to be done here because LinkedToObjectList may not always contain the object when it is loaded
                Writer.Write(_Source.ID)
            Else
                Writer.Write("")
            End If
            Writer.Write(_SourceDictionaryIndex)
            ' The field is written rather than Parent, so a common parent not yet computed is
            ' saved as an empty ID.
            If Not _CommonParent Is Nothing Then
                Writer.Write(_CommonParent.ID)
            Else
                Writer.Write("")
            End If
            If Not _CardinalityRule Is Nothing Then
                Writer.Write(_CardinalityRule.ID)
            Else
                Writer.Write("")
            End If
            SaveVeltaNoDictionaryToFile(_SubContextualLinks, Writer)
            If Not _ContextualLink Is Nothing Then
                Writer.Write(_ContextualLink.ID)
            Else
                Writer.Write("")
            End If
        Else
            ' BinaryWriter.Write(String) throws on Nothing, so each raw ID is replaced with an
            ' empty string before it is written.
            If _DestinationID Is Nothing Then _DestinationID = ""
            Writer.Write(_DestinationID)
            Writer.Write(_DestinationDictionaryIndex)
            If _SourceID Is Nothing Then _SourceID = ""
            Writer.Write(_SourceID)
            Writer.Write(_SourceDictionaryIndex)
            If _CommonParentID Is Nothing Then _CommonParentID = ""
            Writer.Write(_CommonParentID)
            If _CardinalityRuleID Is Nothing Then _CardinalityRuleID = ""
            Writer.Write(_CardinalityRuleID)
            SaveObjectIDListToFile(_SubContextualLinkIDs, Writer)
            If _ContextualLinkID Is Nothing Then _ContextualLinkID = ""
            Writer.Write(_ContextualLinkID)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the fields in SaveToFile's order and keeps only IDs and indexes. Object IDs are
    ''' prefixed with CurrentInstanceID through AppendIDs; the rule ID is stored as read. The IDs
    ''' are resolved later by ProcessReferencesAfterLoad.
    ''' </summary>
    Public Overrides Function LoadFromStream(FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses

        Dim LoadStatus As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)

        _DestinationID = AppendIDs(CurrentInstanceID, Reader.ReadString)
        _DestinationDictionaryIndex = Reader.ReadInt32()
        _SourceID = AppendIDs(CurrentInstanceID, Reader.ReadString)
        _SourceDictionaryIndex = Reader.ReadInt32()
        _CommonParentID = AppendIDs(CurrentInstanceID, Reader.ReadString)
        _CardinalityRuleID = Reader.ReadString()
        _SubContextualLinkIDs = LoadObjectIDS(Reader, CurrentInstanceID)
        _ContextualLinkID = AppendIDs(CurrentInstanceID, Reader.ReadString)
        Return LoadStatus
    End Function

    ''' <summary>
    ''' Swaps each loaded ID for the matching object. References whose ID is absent stay Nothing.
    ''' The raw ID fields are cleared at the end, so this must run after LoadFromStream and only
    ''' once per load.
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects As VeltaNoDictionary, ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False

        'replace guid with real links
        If LoadedVeltaNoBaseObjects.ContainsKey(_DestinationID) Then
            _Destination = LoadedVeltaNoBaseObjects(_DestinationID, -1)
            _Destination.SetLoadedLink(Me, _DestinationDictionaryIndex) 'we have to put the ling in this oblect dictionary at the savded position to keep the dictionary order
        End If
        'We need the following step to pootentially avoid to have to reload the ouptut object of the bridge data dictionary in the bridge connector dictionary but from the bridge layout itself
        If LoadedVeltaNoBaseObjects.ContainsKey(_SourceID) Then
            _Source = LoadedVeltaNoBaseObjects(_SourceID, -1)
            _Source.SetLoadedLink(Me, _SourceDictionaryIndex) 'we have to put the ling in this oblect dictionary at the savded position to keep the dictionary order
        End If
        If LoadedVeltaNoBaseObjects.ContainsKey(_CommonParentID) Then
            _CommonParent = LoadedVeltaNoBaseObjects(_CommonParentID, -1)
        End If
        If LoadedVeltaNoBaseObjects.ContainsKey(_CardinalityRuleID) Then
            _CardinalityRule = LoadedVeltaNoBaseObjects(_CardinalityRuleID, -1)
        End If

        ' A rule absent from the loaded objects is looked up by ID in the current environment.
        If _CardinalityRule Is Nothing And Not CurrentEnvironment Is Nothing Then
            _CardinalityRule = CurrentEnvironment.GetEnvironmentElementByID(_CardinalityRuleID)
        End If
        _SubContextualLinks = LoadVeltaNoDictionaryFromListOfIDs(_SubContextualLinkIDs, LoadedVeltaNoBaseObjects)
        If LoadedVeltaNoBaseObjects.ContainsKey(_ContextualLinkID) Then
            _ContextualLink = LoadedVeltaNoBaseObjects(_ContextualLinkID, -1)
        End If

        _DestinationID = Nothing
        _SourceID = Nothing
        _CommonParentID = Nothing
        _CardinalityRuleID = Nothing
        _SubContextualLinkIDs = Nothing
        _ContextualLinkID = Nothing
        Return True
    End Function
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ForSaveOrCopy As Boolean = False, Optional VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        ' The save/copy layout stores IDs and indexes as strings, in SaveToFile's order, with the
        ' endpoint indexes refreshed first. The other layout stores live references for in-memory
        ' undo. ReadObjectSnapShot must consume either layout in the same order.
        If ForSaveOrCopy Then
            If Not _Destination Is Nothing Then
                _DestinationDictionaryIndex = Destination.GetDictionaryIndexforRelation(Me)
                ObjectSnapShot.Add(_Destination.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            ObjectSnapShot.Add(_DestinationDictionaryIndex.ToString)
            If Not _Source Is Nothing Then
                _SourceDictionaryIndex = Source.GetDictionaryIndexforRelation(Me)
                ObjectSnapShot.Add(_Source.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            ObjectSnapShot.Add(_SourceDictionaryIndex.ToString)
            If Not _CommonParent Is Nothing Then
                ObjectSnapShot.Add(_CommonParent.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            If Not _CardinalityRule Is Nothing Then
                ObjectSnapShot.Add(_CardinalityRule.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_SubContextualLinks))
            If Not _ContextualLink Is Nothing Then
                ObjectSnapShot.Add(_ContextualLink.ID)
            Else
                ObjectSnapShot.Add("")
            End If
        Else
            ObjectSnapShot.Add(_Destination)
            ObjectSnapShot.Add(_Source)
            ObjectSnapShot.Add(_CommonParent)
            ObjectSnapShot.Add(_CardinalityRule)
            ObjectSnapShot.Add(_SubContextualLinks)
            ObjectSnapShot.Add(_ContextualLink)
        End If
        Return ObjectSnapShot
    End Function
    ''' <summary>
    ''' Base items are read first, then this class's items in MakeObjectSnapShot's order; the index
    ''' strings are converted back to integers.
    ''' </summary>
    Public Overrides Function ReadObjectSnapShot(ObjectSnapShot As VeltaNoSnapShot, VeltaNoMagic As Boolean, Optional ForLoadOrCopy As Boolean = False, Optional LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim ReadSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        If ForLoadOrCopy Then
            Dim OId As String = CType(ObjectSnapShot.ReadItem, String)
            _Destination = SetReference(OId, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _DestinationDictionaryIndex = CType(ObjectSnapShot.ReadItem, Integer)
            OId = CType(ObjectSnapShot.ReadItem, String)
            _Source = SetReference(OId, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _SourceDictionaryIndex = CType(ObjectSnapShot.ReadItem, Integer)
            OId = CType(ObjectSnapShot.ReadItem, String)
            _CommonParent = SetReference(OId, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            Dim RuleId As String = CType(ObjectSnapShot.ReadItem, String)
            ' The rule is resolved only when an environment is supplied and the ID is not blank,
            ' first among loaded objects and then in the environment. Otherwise _CardinalityRule
            ' keeps its previous value.
            If Not CurrentEnvironment Is Nothing Then
                If RuleId <> "" Then
                    _CardinalityRule = SetReference(RuleId, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
                    If _CardinalityRule Is Nothing Then
                        _CardinalityRule = CurrentEnvironment.GetEnvironmentElementByID(RuleId)
                    End If
                End If
            End If
            _SubContextualLinks = ConvertListOfGuidsInVeltaNoDictionary(DirectCast(ObjectSnapShot.ReadItem, Generic.List(Of String)), LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            OId = CType(ObjectSnapShot.ReadItem, String)
            _ContextualLink = SetReference(OId, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            ' A restored link missing either end is flagged deleted.
            If _Source Is Nothing Or _Destination Is Nothing Then IsDeleted = True
        Else
            _Destination = CType(ObjectSnapShot.ReadItem, VeltaNoObject)
            _Source = CType(ObjectSnapShot.ReadItem, VeltaNoObject)
            _CommonParent = CType(ObjectSnapShot.ReadItem, VeltaNoObject)
            _CardinalityRule = CType(ObjectSnapShot.ReadItem, VeltaNoCardinalityRule)
            _SubContextualLinks = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)
            ' An empty dictionary replaces Nothing, because DeleteObject, ResetValidationStatus
            ' and GetSubContextualLinks iterate SubContextualLinks.List directly.
            If _SubContextualLinks Is Nothing Then _SubContextualLinks = New VeltaNoDictionary
            _ContextualLink = CType(ObjectSnapShot.ReadItem, VeltaNoRelationalLink)
        End If
        Return ReadSnapShot
    End Function

    ''' <summary>
    ''' After the base clone, the clone is registered at index -1 in the link lists of this link's
    ''' source and destination, so both ends must be set.
    ''' </summary>
    Public Overrides Function VeltaNoMagicClone() As VeltaNoBaseObject
        Dim Link As VeltaNoRelationalLink
        Link = MyBase.VeltaNoMagicClone
        _Source.AddToLinkedObjects(Link, -1) 'rebuild the link object in source and destination to link it to the new clone
        _Destination.AddToLinkedObjects(Link, -1) 'rebuild the link object in source and destination to link it to the new clone
        Return Link
    End Function
End Class
