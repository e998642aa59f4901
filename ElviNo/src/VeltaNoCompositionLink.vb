Imports System.IO
Imports WW.Cad.Model
Imports RalraRia
Public Class VeltaNoCompositionLink
    Inherits VeltaNoBaseObject
    ''' <summary>
    ''' Blank-creation constructor that only forwards the flag to the base class; it sets no parent,
    ''' child or configuration assignment, so those must be filled in afterwards, for example by
    ''' LoadFromStream and ProcessReferencesAfterLoad.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.new(BlankCreationFlag)
    End Sub
    Public Sub New(Parent As VeltaNoObject, Child As VeltaNoObject)
        ' If the base constructor flags CreationError, the link is left without parent or child,
        ' which IsValid and IsCorrupted then report.
        MyBase.New(False, False)
        If CreationError Then Exit Sub
        _Parent = Parent
        _Child = Child
        ' A link made without a parent keeps the default InstanceID and gets no context. Child
        ' must not be Nothing, because it is dereferenced further down.
        If _Parent IsNot Nothing Then
            _InstanceID = _Parent.InstanceID
            Dim RootObject As VeltaNoObject = Parent.RootObject
            SetContext(RootObject)
        End If
        Dim ConfTools As VeltaNoConfigurationTools = Me.ConfigurationTools(Me)
        If ConfTools IsNot Nothing Then
            ' When the link resolves configuration tools through its parent chain, the tools owned
            ' by the root object's configuration tools are used for the revision and option
            ' assignment below.
            ConfTools = Me.ConfigurationTools.RootObject.ConfigurationTools
        End If
        Me.AssignToCurrentRev(ConfTools)
        ' Only links to configurable object types are also tied to the active leaf options; other
        ' links are tied to the current revision alone.
        If _Child.IsObjectTypeConfigurable Then
            Me.AssignToActiveLeafOptions(ConfTools)
        End If
    End Sub
    Public Overrides ReadOnly Property Project() As VeltaNoProject
        Get
            Dim CurrentProject As VeltaNoProject = Nothing
            ' A link has no project of its own; it reports its parent's project, or Nothing when
            ' there is no parent.
            If _Parent IsNot Nothing Then
                If _Parent.Project IsNot Nothing Then
                    CurrentProject = _Parent.Project
                End If
            End If
            Return CurrentProject
        End Get
    End Property
    Public Property Child As VeltaNoObject
        Get
            Return _Child
        End Get
        Set(value As VeltaNoObject)
            ' Assigning the same reference is a no-op, so no undo snapshot is recorded for it.
            ' SetParent writes the parent field with no snapshot and no such check.
            If _Child Is value Then Exit Property
            SaveObjectForUndo()
            _Child = value
        End Set
    End Property
    Public Overloads Overrides Property Parent(Optional ByVal FullConf As Boolean = False) As VeltaNoObject
        Get
            Return _Parent
        End Get
        Set(value As VeltaNoObject)
            If _Parent Is value Then Exit Property
            SaveObjectForUndo()
            _Parent = value
        End Set
    End Property
    Public Overrides ReadOnly Property IsValid(Optional ByVal FullConf As Boolean = False, Optional ByVal WithoutOverload As Boolean = False) As Boolean
        Get
            ' Only standard, non-FullConf results are cached. The cache is cleared by
            ' ResetValidationStatus, which sets _StandardValidationCalculated back to False.
            If (_StandardValidationCalculated = True And FullConf = False) Then Return _StandardIsValid
            Dim ResultValue As Boolean = False
            Select Case True
                ' Select Case True takes the first matching case, so order matters. Deleted or
                ' broken links are rejected before the revision shortcuts. Those shortcuts also
                ' guard VeltaNoValidationTest, which dereferences _Parent.
                Case _IsDeleted <> False, _Parent Is Nothing <> False, _Child Is Nothing <> False, CreationError = True
                    ResultValue = False
                Case VeltaNoObject.VeltaNoTypeTest(_Child, GetType(VeltaNoRevision)) = True
                    ResultValue = True
                Case VeltaNoObject.VeltaNoTypeTest(_Parent, GetType(VeltaNoRevision)) = True
                    ResultValue = True
                Case VeltaNoObject.VeltaNoTypeTest(_Child, GetType(VeltaNoConfigurationTools)) = True
                    ResultValue = True
                Case VeltaNoValidationTest(FullConf) = False
                    ResultValue = False
                Case Else
                    ResultValue = True
            End Select
            ' In standard mode the computed value is stored in _StandardIsValid, but the result
            ' returned is the base class's IsValid, which can read that stored value. FullConf
            ' results skip both the cache and the base.
            If FullConf = False Then
                _StandardIsValid = ResultValue
                Return MyBase.IsValid(FullConf, WithoutOverload)
            Else
                Return ResultValue
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            ' Configuration tools always come from the parent; a link with no parent returns
            ' Nothing.
            Select Case True
                Case _Parent Is Nothing = False
                    ' For a parent that is a revision or configuration tools, the parent itself is
                    ' passed as the initial caller. For any other parent, the caller given here is
                    ' passed up unchanged. Example: a link under an option parent called with
                    ' InitialCallerObject = Me hands Me on to the option's ConfigurationTools.
                    If (VeltaNoObject.VeltaNoTypeTest(_Parent, GetType(VeltaNoRevision)) = True Or VeltaNoObject.VeltaNoTypeTest(_Parent, GetType(VeltaNoConfigurationTools)) = True) = True Then
                        Return _Parent.ConfigurationTools(_Parent)
                    Else
                        Return _Parent.ConfigurationTools(InitialCallerObject)
                    End If
                Case Else
            End Select
            Return Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property ObjectHasChanged() As Boolean
        Get
            ' A link counts as changed if its own flag is set or its child has changed. A link
            ' with no child always reports True.
            If _ObjectHasChanged = True Then
                Return True
            Else
                If Child IsNot Nothing Then
                    Return Child.ObjectHasChanged
                Else
                    Return True
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' These two indexes hold the link's positions in the parent's children links and the child's
    ''' parents links. They are filled in from the live objects before saving or snapshotting, and
    ''' they carry loaded values until ProcessReferencesAfterLoad zeroes them.
    ''' </summary>
    Public ReadOnly Property ParentDictionaryindex As Integer
        Get
            Return _ParentDictionaryindex
        End Get
    End Property
    Public ReadOnly Property ChildDictionaryIndex As Integer
        Get
            Return _ChildDictionaryIndex
        End Get
    End Property
    Public Overrides ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            ' Environment and SystemOwner are taken from the object returned by Me(False), with
            ' Nothing when that object is missing.
            If Me(False) IsNot Nothing Then
                Return Me(False).Environment(LoadIfEmpty)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property RootObject As VeltaNoObject
        Get
            ' The root is the parent's root; a link without a parent has no root.
            If _Parent Is Nothing Then
                Return Nothing
            Else
                Return _Parent.RootObject
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property IsCorrupted() As Boolean
        Get
            ' Corruption is judged only by a missing parent or child. Deleted state and validation
            ' are not looked at here.
            If _Parent Is Nothing Or _Child Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property SystemOwner() As VeltaNoSystem
        Get
            If Me(False) IsNot Nothing Then
                Return Me(False).SystemOwner
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Overridable Sub DeleteObject(Optional ByVal MustRaiserefresh As Boolean = True)
        ' System links are never deleted.
        If IsSystem = True Then Exit Sub
        Dim CurrentParent As VeltaNoObject = Me(False)
        ' The undo snapshot is taken before GetEditableObject, which may clone a revision- or
        ' option-specific copy. That copy, not necessarily Me, is the one removed from the current
        ' options.
        Me.SaveObjectForUndo()
        Dim LinkToEdit As VeltaNoBaseObject = Me.GetEditableObject
        LinkToEdit.RemoveFromCurrentOptions(Me.ConfigurationTools(Me), Me)
        ' The parent's validation is reset so that its cached IsValid is recomputed without this
        ' link. CurrentParent must not be Nothing here.
        CurrentParent.ResetValidationStatus()
        If MustRaiserefresh = True Then
            Session.RefreshUIsSelectedObjects()
        End If
    End Sub
    Public Overrides Function GetSubObjectsCollection(ByVal RootObject As VeltaNoObject, Optional ByVal SubObjectsCollection As VeltaNoDictionary = Nothing, Optional ByVal ValidObjectsOnly As Boolean = False, Optional ByVal ForSave As Boolean = False, Optional ByVal FullConf As Boolean = False) As VeltaNoDictionary
        If SubObjectsCollection Is Nothing Then
            SubObjectsCollection = New VeltaNoDictionary
        End If
        ' With ValidObjectsOnly, an invalid link contributes neither itself nor anything beneath
        ' its child.
        If ValidObjectsOnly = True Then
            If IsValid = False Then Return SubObjectsCollection
        End If
        ' The ContainsKey(ID) check stops a link already in the collection from being walked
        ' twice. A deleted link, or one whose child is missing or deleted, adds nothing.
        If IsDeleted = False And SubObjectsCollection.ContainsKey(ID) = False Then
            If Child IsNot Nothing Then
                If Child.IsDeleted = False Then
                    SubObjectsCollection.Add(Me, "")
                    ' The same collection instance is threaded through the child's recursive walk,
                    ' and its result replaces the local reference.
                    SubObjectsCollection = _Child.GetSubObjectsCollection(RootObject, SubObjectsCollection, ValidObjectsOnly, ForSave, FullConf)
                End If
            End If
        End If
        Return SubObjectsCollection
    End Function
    Public Function AreLinkedObjectsInCollection(ByVal ObjectList As VeltaNoDictionary) As Boolean
        ' Both Child and Parent must be set here, since both IDs are read. The result is True only
        ' when both endpoints are present in ObjectList.
        If ObjectList Is Nothing Then Return False
        If ObjectList.ContainsKey(_Child.ID) = True And ObjectList.ContainsKey(_Parent.ID) = True Then
            Return True
        Else
            Return False
        End If
    End Function
    Protected Overrides Function VeltaNoValidationTest(Optional ByVal FullConf As Boolean = False) As Boolean
        Select Case True
            ' An invalid parent makes the link invalid whatever its child is.
            Case _Parent.IsValid = False
                Return False
            Case Else
                Dim ConfToTest As VeltaNoConfigurationTools = Me.ConfigurationTools(Me)
                ' For a child that is not configurable in these tools, the standard check only
                ' asks whether the link belongs to the current revision, and a FullConf check
                ' accepts it outright. Configurable children go through the base class's
                ' configuration test.
                If _Child.IsObjectConfigurable(ConfToTest) = False Then
                    If FullConf = False Then
                        Return IsValidForCurrentRevision(ConfToTest)
                    Else
                        Return True
                    End If
                Else
                    Return MyBase.VeltaNoValidationTest(FullConf)
                End If
        End Select
    End Function
    Protected Overrides Function IsValidForCurrentConfiguration(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        ' Links hanging directly under an option or a revision are accepted for any configuration;
        ' the base rule applies only to links under other parents.
        If VeltaNoObject.VeltaNoTypeTest(_Parent, GetType(VeltaNoOption)) = True Or VeltaNoObject.VeltaNoTypeTest(_Parent, GetType(VeltaNoRevision)) = True Then
            Return True
        Else
            Return MyBase.IsValidForCurrentConfiguration(ContextualConfigurationTools)
        End If
    End Function
    Public Overrides Sub ResetValidationStatus(Optional ByRef ObjectsWithCashedResetSoFar As HashSet(Of String) = Nothing, Optional ByRef ObjectsWithValidationStatusResetSoFar As HashSet(Of String) = Nothing)
        ' Both sets are ByRef, so sets created here are seen by the caller. One set is shared
        ' across the whole recursive reset.
        If ObjectsWithCashedResetSoFar Is Nothing Then
            ObjectsWithCashedResetSoFar = New HashSet(Of String)
        End If
        If ObjectsWithValidationStatusResetSoFar Is Nothing Then
            ObjectsWithValidationStatusResetSoFar = New HashSet(Of String)
        End If
        ' ObjectUndoID marks objects already reset in this pass, which ends cycles and repeated
        ' visits through shared children.
        If ObjectsWithValidationStatusResetSoFar.Contains(ObjectUndoID) = True Then Exit Sub
        ObjectsWithValidationStatusResetSoFar.Add(ObjectUndoID)
        _StandardValidationCalculated = False
        If _Child IsNot Nothing Then
            _Child.ResetValidationStatus(ObjectsWithCashedResetSoFar, ObjectsWithValidationStatusResetSoFar)
        End If
    End Sub
    Public Overrides Sub ResetObjectHasChanged()
        ' A link left without a child is marked deleted while its changed state is reset. A link
        ' with a child resets that child as well.
        MyBase.ResetObjectHasChanged()
        If Child IsNot Nothing Then
            Child.ResetObjectHasChanged()
        Else
            IsDeleted = True
        End If
    End Sub
    Public Overrides Function Supersedes(ByVal ClonedObject As VeltaNoBaseObject) As Boolean
        ' Anything that is not a composition link never supersedes.
        Dim ClonedLinkTobeTested As VeltaNoCompositionLink = TryCast(ClonedObject, VeltaNoCompositionLink)
        If ClonedLinkTobeTested Is Nothing Then Return False
        ' Superseding is decided by position in the shared parent's children links. Example: this
        ' link at index 2 and the clone at index 5 give True; a clone not found in the parent (-1)
        ' gives False.
        Dim IndexInParent As Integer = _Parent.ChildLinkIndex(Me)
        Dim IndexClonedInParent As Integer = _Parent.ChildLinkIndex(ClonedLinkTobeTested)
        If IndexClonedInParent = -1 Then Return False
        Dim IsSuperseding As Boolean = False
        If IndexClonedInParent > IndexInParent Then
            IsSuperseding = True
        End If
        Return IsSuperseding
    End Function
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ParentLogicalPath As VeltaNoDictionary, SourceObject As VeltaNoBaseObject, CopiedSourceObject As VeltaNoObject, CopiedObjectsCollection As VeltaNoCloningDictionary, ExternalObjectsCollection As VeltaNoDictionary, WithOptions As Boolean) As Boolean
        If MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) = False Then Return False
        Dim SourceBAseObject As VeltaNoCompositionLink = DirectCast(SourceObject, VeltaNoCompositionLink)
        ' Resolved or contextual objects remap their parent and child to the copies found in
        ' CopiedObjectsCollection. True is returned only when both ends end up set.
        If _LoadResolved = True Or SourceObject.ContextObject IsNot Nothing Then
            If CopiedObjectsCollection.ContainsKeyAsObject(SourceBAseObject._Child) = True Then
                _Child = CopiedObjectsCollection.ItemByObject(SourceBAseObject._Child)
            End If
            If CopiedObjectsCollection.ContainsKeyAsObject(SourceBAseObject._Parent) = True Then
                _Parent = CopiedObjectsCollection.ItemByObject(SourceBAseObject._Parent)
            End If
            ' An endpoint with no copy in the collection keeps whatever reference this link
            ' already held.
            If _Child IsNot Nothing And _Parent IsNot Nothing Then
                Return True
            End If
        Else
            ' For unresolved sources only the raw IDs and indexes are carried over, to be resolved
            ' later, and this branch returns False.
            _ChildID = SourceBAseObject._ChildID
            _ChildDictionaryIndex = SourceBAseObject._ChildDictionaryIndex
            _ParentID = SourceBAseObject._ParentID
            _ParentDictionaryindex = SourceBAseObject.ParentDictionaryindex
        End If
        Return False
    End Function
    Public Overrides Function CreateClonedObjects(ClonedParentObject As VeltaNoBaseObject, CommonIdManager As VeltaNoCommonIDManager, ByRef ClonedObjectCollection As VeltaNoCloningDictionary, Purpose As VeltaNoClipBoard.CloningPurpose, CurrentInstanceID As String, TopinstanceDeclared As Boolean, RootObjectSaved As VeltaNoObject, ForCut As Boolean, WithOptions As Boolean, ByRef ExternalObjectsCollection As VeltaNoDictionary) As VeltaNoBaseObject
        ' A link with no child is not cloned at all.
        If _Child Is Nothing Then Return Nothing
        Dim ClonedObject As VeltaNoBaseObject
        ClonedObject = MyBase.CreateClonedObjects(ClonedParentObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
        If ClonedObject Is Nothing Then Return Nothing
        Dim ClonedChild As VeltaNoBaseObject
        ' The child is cloned after the link, with the link clone as its cloned parent. The link
        ' clone is what is returned.
        ClonedChild = Child.CreateClonedObjects(ClonedObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
        Return ClonedObject
    End Function
    ''' <summary>
    ''' Links take no part in the object caches: adding and removing do nothing, and updating
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Sub AddToCashes(ByVal ParentObject As VeltaNoObject)
    End Sub
    Public Overrides Sub RemoveFromCashes(ByVal ParentObject As VeltaNoObject)
    End Sub
    Public Overrides Function UpdateInCashes(ByVal ParentObject As VeltaNoObject) As VeltaNoBaseObject
        Return Nothing
    End Function
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        ' A deleted link does not upgrade its child.
        If IsDeleted = False Then
            If Child IsNot Nothing Then
                Child.Upgrade()
            End If
        End If
    End Sub
    Public Overrides Function ShouldBeSaved() As Boolean
        ' A property child can veto saving the link. Any other child leaves the decision to the
        ' base class.
        Dim ChildToTest As VeltaNoProperty = TryCast(Child, VeltaNoProperty)
        If ChildToTest Is Nothing Then
            Return MyBase.ShouldBeSaved()
        Else
            If ChildToTest.ShouldBeSaved() = False Then
                Return False
            Else
                Return MyBase.ShouldBeSaved()
            End If
        End If
    End Function
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        ' ProcessedObjects, keyed by ObjectUndoID, makes a second visit to the same link during
        ' one undo pass exit at once.
        If ProcessedObjects Is Nothing Then
            ProcessedObjects = New VeltaNoDictionary
        End If
        If ProcessedObjects.ContainsKey(Me.ObjectUndoID) = False Then
            ProcessedObjects.Add(Me, Me.ObjectUndoID)
        Else
            Exit Sub
        End If
        ' Cached values are reset on the link, its parent and its child only, with False passed to
        ' each; there is no walk further down from here.
        ResetCashedValues(False)
        If _Parent IsNot Nothing Then
            _Parent.ResetCashedValues(False)
        End If
        If _Child IsNot Nothing Then
            _Child.ResetCashedValues(False)
        End If
    End Sub
    Public Sub RemoveFromDataStructureScope()
        Dim CurrentParent As VeltaNoObject = _Parent
        ' The child is taken out of the data structure scope before both references are cleared,
        ' so the link ends up detached at both ends.
        If _Child IsNot Nothing Then
            _Child.RemoveFromDataStructureScope()
        End If
        _Child = Nothing
        _Parent = Nothing
    End Sub
    Public Sub SetParent(ByVal NewParent As VeltaNoObject)
        _Parent = NewParent
    End Sub
    Public Overrides Function WillObjectShareSameParentSystemAfterCopy(ByVal NewParentObject As VeltaNoBaseObject) As Boolean
        Select Case True
            ' The case order matters. A missing target or a missing current owner gives False
            ' before the grouping check, and VeltaNoGraphicalGrouping.IsImplementing returns True
            ' without comparing systems.
            Case NewParentObject Is Nothing
                Return False
            Case SystemOwner Is Nothing
                Return False
            Case VeltaNoGraphicalGrouping.IsImplementing = True
                Return True
            Case NewParentObject.SystemOwner Is Nothing
                Return False
            Case NewParentObject.SystemOwner Is SystemOwner = True
                Return True
            Case Else
                Return False
        End Select
    End Function
    Public Overrides Function SaveToFile(ByRef Writer As BinaryWriter) As Boolean
        If LoadResolved = True Or ContextObject IsNot Nothing Then
            ' When references are live, a link whose child is missing or deleted is skipped. It
            ' writes nothing and reports success, so it is dropped from the file.
            If Child Is Nothing OrElse Child.IsDeleted Then Return True
        End If
        If MyBase.SaveToFile(Writer) = False Then Return False
        ' Four fields are written in a fixed order: child ID, child index, parent ID, parent
        ' index. LoadFromStream reads them back in that same order.
        If _LoadResolved = True Or ContextObject IsNot Nothing Then
            If _Child IsNot Nothing Then
                ' Indexes are recomputed from the live parent and child just before writing, so
                ' they match the current link lists rather than values held from loading.
                _ChildDictionaryIndex = Child.GetDictionaryIndexforParents(Me)
                Writer.Write(_Child.ID)
            Else
                Writer.Write("")
            End If
            Writer.Write(_ChildDictionaryIndex)
            If _Parent IsNot Nothing Then
                _ParentDictionaryindex = Me(False).GetDictionaryIndexforChildren(Me)
                Writer.Write(_Parent.ID)
            Else
                Writer.Write("")
            End If
            Writer.Write(_ParentDictionaryindex)
        Else
            ' Unresolved links write back the IDs kept from loading. Nothing is replaced by "",
            ' because BinaryWriter.Write(String) throws on a null string.
            If _ChildID Is Nothing Then
                _ChildID = ""
            End If
            Writer.Write(_ChildID)
            Writer.Write(_ChildDictionaryIndex)
            If _ParentID Is Nothing Then
                _ParentID = ""
            End If
            Writer.Write(_ParentID)
            Writer.Write(_ParentDictionaryindex)
        End If
        Return True
    End Function
    Public Overrides Function LoadFromStream(FileVersion As Integer, ByRef Reader As BinaryReader, CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim ReadingResult As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        ' IDs read from the stream are combined with CurrentInstanceID through AppendIDs, so they
        ' match the keys used when references are resolved after loading.
        _ChildID = VeltaNoBaseObject.AppendIDs(CurrentInstanceID, Reader.ReadString)
        _ChildDictionaryIndex = Reader.ReadInt32
        _ParentID = VeltaNoBaseObject.AppendIDs(CurrentInstanceID, Reader.ReadString)
        _ParentDictionaryindex = Reader.ReadInt32
        Return ReadingResult
    End Function
    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) = False Then Return False
        ' IDs are resolved against the loaded objects, and the link registers itself at its saved
        ' index in the child's parents links and the parent's children links. An ID that is not
        ' found leaves that end unset, yet the method still returns True.
        If LoadedVeltaNoBaseObjects.ContainsKey(_ChildID) = True Then
            _Child = LoadedVeltaNoBaseObjects.Item(_ChildID)
            _Child.AddToParentsLinks(Me, _ChildDictionaryIndex)
        End If
        If LoadedVeltaNoBaseObjects.ContainsKey(_ParentID) = True Then
            _Parent = LoadedVeltaNoBaseObjects.Item(_ParentID)
            _Parent.AddToChildrenLinks(Me, _ParentDictionaryindex)
        End If
        ' The temporary IDs and indexes are cleared once resolution is done, so later saves go
        ' through the live-reference branch.
        _ChildID = Nothing
        _ChildDictionaryIndex = 0
        _ParentID = Nothing
        _ParentDictionaryindex = 0
        Return True
    End Function
    Public Overloads Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        ' For save or copy, four strings are stored: child ID, child index, parent ID, parent
        ' index. Otherwise only the two object references are stored. ReadObjectSnapShot must read
        ' the same items in the same order for the same mode.
        If ForSaveOrCopy = True Then
            If _Child IsNot Nothing Then
                _ChildDictionaryIndex = Child.GetDictionaryIndexforParents(Me)
                ObjectSnapShot.Add(_Child.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            ObjectSnapShot.Add(_ChildDictionaryIndex.ToString)
            If _Parent IsNot Nothing Then
                _ParentDictionaryindex = Me(False).GetDictionaryIndexforChildren(Me)
                ObjectSnapShot.Add(_Parent.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            ObjectSnapShot.Add(_ParentDictionaryindex.ToString)
        Else
            ObjectSnapShot.Add(_Child)
            ObjectSnapShot.Add(_Parent)
        End If
        Return ObjectSnapShot
    End Function
    Public Overloads Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim ReadSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        If ForLoadOrCopy = True Then
            Dim IDToSet As String = CStr(ObjectSnapShot.ReadItem)
            ' In load or copy mode, IDs are resolved through SetReference against the loaded
            ' objects and the extended objects collection.
            _Child = SetReference(IDToSet, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _ChildDictionaryIndex = CInt(ObjectSnapShot.ReadItem)
            IDToSet = CStr(ObjectSnapShot.ReadItem)
            _Parent = SetReference(IDToSet, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _ParentDictionaryindex = CInt(ObjectSnapShot.ReadItem)
        Else
            ' In plain snapshot mode, the stored child and parent references are restored
            ' directly.
            _Child = CType(ObjectSnapShot.ReadItem, VeltaNoObject)
            _Parent = CType(ObjectSnapShot.ReadItem, VeltaNoObject)
        End If
        Return ReadSnapShot
    End Function
    Public Function GetEditableObject() As VeltaNoCompositionLink
        ' The editable link is found or created in two steps, first for the current revision and
        ' then for the active options, both with the parent's configuration tools. Passing _Parent
        ' and _Child attaches each copy to this link's own ends.
        Dim ContextualTool As VeltaNoConfigurationTools = _Parent.ConfigurationTools(_Parent)
        Return DirectCast(DirectCast(GetOrCreateCompositionLinkBornedForCurrentRev(ContextualTool, _Parent, _Child, False), VeltaNoCompositionLink).GetorCreateCompositionLinkBornedForActiveOptions(ContextualTool, _Parent, _Child, False), VeltaNoCompositionLink)
    End Function
    Public Function GetOrCreateCompositionLinkBornedForCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, ByVal ParentObject As VeltaNoObject, ByVal ChildObject As VeltaNoObject, Optional ByVal ForceCloning As Boolean = False) As VeltaNoBaseObject
        ' ForceCloning is handed to the base helper, and the resulting link is then wired to the
        ' given parent and child.
        Dim ClonedLink As VeltaNoCompositionLink = DirectCast(GetOrCreateObjectBornedForCurrentRev(ContextualConfigurationTools, ForceCloning), VeltaNoCompositionLink)
        AssignToClonedParentAndOrChild(ClonedLink, ParentObject, ChildObject)
        Return ClonedLink
    End Function
    Public Overloads Function GetorCreateCompositionLinkBornedForActiveOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, ByVal ParentObject As VeltaNoObject, ByVal ChildObject As VeltaNoObject, Optional ByVal ForceCloning As Boolean = False) As VeltaNoBaseObject
        Dim ClonedLink As VeltaNoCompositionLink = DirectCast(MyBase.GetorCreateObjectBornedForActiveOptions(ContextualConfigurationTools, ForceCloning), VeltaNoCompositionLink)
        AssignToClonedParentAndOrChild(ClonedLink, ParentObject, ChildObject)
        Return ClonedLink
    End Function
    Private Sub AssignToClonedParentAndOrChild(ByVal ClonedLink As VeltaNoCompositionLink, ByVal ParentObject As VeltaNoObject, ByVal ChildObject As VeltaNoObject)
        ' When no parent is given, the clone takes the object returned by Me(False), and this link
        ' is passed to _Parent.AddToChildrenLinks as the third argument. When a parent is given,
        ' Nothing is passed instead.
        If ParentObject Is Nothing Then
            ' The assignment goes through the Parent setter, which records an undo snapshot only
            ' when the reference actually changes; the same holds for the Child setter below.
            ClonedLink.Parent = Me(False)
            _Parent.AddToChildrenLinks(ClonedLink, False, Me)
        Else
            ClonedLink.Parent = ParentObject
            ParentObject.AddToChildrenLinks(ClonedLink, False, Nothing)
        End If
        ' When no child is given, the clone shares this link's child and is added to that child's
        ' parents links.
        If ChildObject Is Nothing Then
            ClonedLink.Child = Child
            _Child.AddToParentsLinks(ClonedLink)
        Else
            ClonedLink.Child = ChildObject
            ChildObject.AddToParentsLinks(ClonedLink)
        End If
    End Sub
End Class
