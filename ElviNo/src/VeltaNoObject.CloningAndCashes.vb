' Part of the shared object model: it gathers work objects and sub-objects, clones an object tree,
' maps references onto the copies, dispatches row-move requests, resolves file paths, keeps child,
' link and ID-value caches in step, detaches objects from the data structure, and upgrades loaded
' objects. CreateClonedObjects clones this object through the base class, then its composition
' children, then its eligible relational links, handing each the instance ID it has built.
' ProcessReferencesAfterReadBasicValues rebuilds the parent, child and link dictionaries of a copy
' by looking each source entry up in the copied-objects collection. A child calls AddToCashes,
' RemoveFromCashes or UpdateInCashes on itself, and these pass it to the parent's ChildrenCashes
' methods. Those methods edit the _CashedChildren and _ChildrenWorkObjects lists, and
' GetWorkObjectsCollection reads the second of them through ChildrenWorkObjects.
Option Explicit On
Option Infer Off

Imports ElviNo.VeltaNoProperty
Imports System.IO
Imports System.Windows.Forms

Partial Public Class VeltaNoObject
    Inherits VeltaNoBaseObject
    Implements IVeltaNoMenuCaller


#Region "Methods Work Objects"
    'return a collection of all work objects acording to entrance parameters (UniquenessScopeClass, ...)
    Public Function GetWorkObjectsCollection(ByVal UniquenessScopeClass As VeltaNoClass, Optional ByVal NumberingFormat As VeltaNoNumberingFormat = Nothing, Optional ByRef WorkObjectsSoFar As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        ' The same dictionary is threaded ByRef through every recursive call, so all levels add to
        ' one result; a new one is created only by the outermost call that passes Nothing.
        If (WorkObjectsSoFar Is Nothing) Then WorkObjectsSoFar = New VeltaNoDictionary
        For Each VeltaNoObject As VeltaNoObject In ChildrenWorkObjects.List
            Dim MyWorkObject As VeltaNoWorkObject = TryCast(VeltaNoObject, VeltaNoWorkObject)
            If (MyWorkObject IsNot Nothing) Then
                If (MyWorkObject.Class IsNot Nothing) Then
                    ' Matching compares class instances with Is, not names, so a work object
                    ' qualifies only when its uniqueness control class is exactly the given class
                    ' object.
                    If (MyWorkObject.Class.GetUniquenessControlClass Is UniquenessScopeClass) Then WorkObjectsSoFar.Add(MyWorkObject, "")
                End If
                ' Recursion into grandchildren happens only when a numbering format is given and
                ' its scope is not Local; with Nothing or a Local scope only direct work-object
                ' children are collected.
                If (NumberingFormat IsNot Nothing) AndAlso Not (NumberingFormat.UniquenessScope = VeltaNoNumberingFormat.UniquenessScopes.Local) Then
                    WorkObjectsSoFar = MyWorkObject.GetWorkObjectsCollection(UniquenessScopeClass, NumberingFormat, WorkObjectsSoFar)
                End If
            End If
        Next
        If (Not ChildConfigurationTools Is Nothing) Then
            ' Work objects held by the child configuration tools are treated as if they were
            ' direct children, with the same matching and recursion rules as the loop above.
            For Each MyWorkObject As VeltaNoWorkObject In ChildConfigurationTools.ChildrenWorkObjects.List
                If (MyWorkObject.Class IsNot Nothing) Then
                    If (MyWorkObject.Class.GetUniquenessControlClass Is UniquenessScopeClass) Then WorkObjectsSoFar.Add(MyWorkObject, "")
                End If
                If (NumberingFormat IsNot Nothing) AndAlso Not (NumberingFormat.UniquenessScope = VeltaNoNumberingFormat.UniquenessScopes.Local) Then
                    WorkObjectsSoFar = MyWorkObject.GetWorkObjectsCollection(UniquenessScopeClass, NumberingFormat, WorkObjectsSoFar)
                End If
            Next
        End If
        Return WorkObjectsSoFar
    End Function

#End Region

#Region "Manage States"
    'determine if this object is a sub-object of the source object represents or linked to it through a Represents, LayoutInstanceOf or IsLayoutInstanceOf relation ship
    Public Overridable Function ExtendedSelectedIndirect(ByVal SourceVeltaNoObject As VeltaNoObject) As Boolean
        ' Searches the links of the source object, not of this object: the first pass returns True
        ' as soon as any object linked to the source by a "Represents" link is this object.
        Dim AssociatedObjects As List(Of VeltaNoObject) = SourceVeltaNoObject.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "Represents")
        For Each MyAssociatedObject As VeltaNoObject In AssociatedObjects
            If (MyAssociatedObject Is Me) Then Return True
        Next
        ' Second pass over "LayoutInstanceOf" links: a linked layout block matches when it is this
        ' object or when its Parent is this object.
        AssociatedObjects = SourceVeltaNoObject.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "LayoutInstanceOf")
        For Each MyAssociatedObject As VeltaNoObject In AssociatedObjects
            Dim MyAssociatedLayoutBlock As VeltaNoLayoutBlock = TryCast(MyAssociatedObject, VeltaNoLayoutBlock)
            ' Linked objects that are not layout blocks are skipped, and the search goes on with
            ' later links.
            Select Case True
                Case MyAssociatedLayoutBlock Is Nothing
                    Continue For
                Case MyAssociatedObject Is Me
                    Return True
                Case MyAssociatedLayoutBlock.Parent Is Me
                    Return True
            End Select
        Next
        Return False
    End Function

#End Region

#Region "Methods Cloning Objects"
    'get new copied objects
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary,
                                                                    ByVal SourceObject As VeltaNoBaseObject,
                                                                    ByVal CopiedSourceObject As VeltaNoObject,
                                                                    ByVal CopiedObjectsCollection As VeltaNoCloningDictionary,
                                                                    ByVal ExternalObjectsCollection As VeltaNoDictionary,
                                                                    ByVal WithOptions As Boolean) As Boolean
        ' The base class maps its own references first, and a failure there stops this level and
        ' is passed on as False.
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then Return False
        Dim MySourceVeltaNoObject As VeltaNoObject = DirectCast(SourceObject, VeltaNoObject)
        ' Full dictionary mapping is done for resolved objects or sources with a context object;
        ' otherwise only the configuration-tools ID is carried over, to be resolved later by ID.
        If (_LoadResolved) Or (SourceObject.ContextObject IsNot Nothing) Then
            _Parents = LoadVeltaNoDictionaryFromCopiedObjects(MySourceVeltaNoObject._Parents, CopiedObjectsCollection)
            _Children = LoadVeltaNoDictionaryFromCopiedObjects(MySourceVeltaNoObject._Children, CopiedObjectsCollection)
            ' Relational links also consult the external objects collection, so a link whose other
            ' end lies outside the copied set can still be mapped.
            _RelationalLinks = LoadVeltaNoDictionaryFromCopiedObjects(MySourceVeltaNoObject._RelationalLinks, CopiedObjectsCollection, ExternalObjectsCollection)
            If Not (MySourceVeltaNoObject._ChildConfigurationTools Is Nothing) Then
                ' The copy receives child configuration tools only if those tools were themselves
                ' copied; otherwise the field keeps whatever value it already holds.
                If (CopiedObjectsCollection.ContainsKeyAsObject(MySourceVeltaNoObject._ChildConfigurationTools)) Then _
                    _ChildConfigurationTools = DirectCast(CopiedObjectsCollection.ItemByObject(MySourceVeltaNoObject._ChildConfigurationTools), VeltaNoConfigurationTools)
            End If
        Else
            _ChildConfigurationToolsId = MySourceVeltaNoObject._ChildConfigurationToolsId
        End If
        Return True
    End Function

    Public Overrides Function CreateClonedObjects(ByVal ClonedParentObject As VeltaNoBaseObject,
                                                  ByVal CommonIdManager As VeltaNoCommonIDManager,
                                                  ByRef ClonedObjectCollection As VeltaNoCloningDictionary,
                                                  ByVal Purpose As VeltaNoClipBoard.CloningPurpose,
                                                  ByVal CurrentInstanceID As String,
                                                  ByVal TopinstanceDeclared As Boolean,
                                                  ByVal RootObjectSaved As VeltaNoObject,
                                                  ByVal ForCut As Boolean,
                                                  ByVal WithOptions As Boolean,
                                                  ByRef ExternalObjectsCollection As VeltaNoDictionary) As VeltaNoBaseObject
        ' Deleted objects produce no clone, and callers that get Nothing skip them.
        If IsDeleted Then Return Nothing
        ' Instance IDs are only extended for file-backed objects placed under an ordinary parent;
        ' see IsInstanciated for the parents that are excluded.
        If IsInstanciated(Me, ClonedParentObject) Then
            If TopinstanceDeclared Then
                ' Inside an instance already declared higher up, this object's own ID segment is
                ' appended; for InstanceID "A/B/" the segment is "B/", giving CurrentInstanceID &
                ' "B/".
                CurrentInstanceID &= GetUnitInstanceID()
            Else
                Select Case Purpose
                    Case VeltaNoClipBoard.CloningPurpose.ForSave
                        ' When saving, the ID becomes this object's InstanceID with the root's
                        ' InstanceID removed, so saved IDs are relative to the root; a blank root
                        ' ID leaves CurrentInstanceID unchanged.
                        If Not RootObjectSaved.InstanceID.Trim = "" Then CurrentInstanceID = InstanceID.Replace(RootObjectSaved.InstanceID, "")
                    Case Else
                        CurrentInstanceID &= VeltaNoBaseObject.GenerateSubID
                End Select
                ' TopinstanceDeclared is ByVal, so setting it affects only this call and the
                ' descendants it passes the value to, not siblings.
                TopinstanceDeclared = True
            End If
        End If
        ' For a copy, the objects at the other end of every relational link are recorded, whatever
        ' the link's state, so later steps can treat them as outside the copied tree.
        If (Purpose = VeltaNoClipBoard.CloningPurpose.ForCopy) AndAlso (Not ExternalObjectsCollection Is Nothing) Then
            For Each MyLink As VeltaNoRelationalLink In _RelationalLinks.List
                ExternalObjectsCollection.Add(MyLink.GetLinkedObject(Me), "")
            Next
        End If

        Dim MyClonedObject As VeltaNoBaseObject = MyBase.CreateClonedObjects(ClonedParentObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
        If (MyClonedObject Is Nothing) Then Return Nothing 'Unable to clone one of the parents

        ' Children are cloned before relational links, so a link whose other end lies in the
        ' copied subtree can find that end already in ClonedObjectCollection.
        For Each MyLink As VeltaNoCompositionLink In _Children.List
            If Not (MyLink.Child Is Nothing) Then
                Dim MyNewChild As VeltaNoBaseObject = MyLink.CreateClonedObjects(MyClonedObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
            End If
        Next
        For Each MyLink As VeltaNoRelationalLink In _RelationalLinks.List
            ' A link is considered only once, only if not deleted and attached to a parent, and
            ' non-parent links are included only when WithOptions is set.
            If Not (ClonedObjectCollection.ContainsKeyAsObject(MyLink)) AndAlso ((MyLink.IsParentLink()) OrElse (WithOptions)) AndAlso Not (MyLink.IsDeleted) AndAlso Not (MyLink.Parent Is Nothing) Then
                If (ClonedObjectCollection.ContainsKeyAsObject(MyLink.GetLinkedObject(Me))) Then
                    Dim MyNewChild As VeltaNoBaseObject = MyLink.CreateClonedObjects(MyClonedObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
                Else
                    Dim LinkedObject As VeltaNoObject = MyLink.GetLinkedObject(Me)
                    If (LinkedObject IsNot Nothing) Then
                        ' A link to an object that is not being cloned is copied only if that
                        ' object accepts one more link of this kind, or unconditionally when the
                        ' operation is a cut.
                        If (MyLink.AdditionalLinkAllowed(LinkedObject)) OrElse ForCut Then
                            Dim MyNewChild As VeltaNoBaseObject = MyLink.CreateClonedObjects(MyClonedObject, CommonIdManager, ClonedObjectCollection, Purpose, CurrentInstanceID, TopinstanceDeclared, RootObjectSaved, ForCut, WithOptions, ExternalObjectsCollection)
                        End If
                    End If
                End If
            End If
        Next

        'copy Overloaded Parents
        For Each VeltaNoObject As VeltaNoobject In OverloadedObjects.List
            ' The overloaded objects are added to the clone's list as the same instances, not as
            ' clones.
            DirectCast(MyClonedObject, VeltaNoObject).OverloadedObjects.Add(VeltaNoObject, "")
        Next

        'keeping the LoadedFile Statement
        DirectCast(MyClonedObject, VeltaNoObject)._FileLoaded = _FileLoaded 'in order to avoid warning message to be displayed after paste

        Return MyClonedObject
    End Function

    ''' <summary>
    ''' Returns True only for a file-backed object whose parent is not the session itself, a class
    ''' catalogue, or the session's saving folder; the empty Case branches fall through to the False
    ''' at the end.
    ''' </summary>
    Public Shared Function IsInstanciated(ByVal SourceObject As VeltaNoObject, ByVal ParentObject As VeltaNoBaseObject) As Boolean
        If (SourceObject.FilePath = "") Then Return False
        Dim ParentAsClassCatalogue As VeltaNoClassCatalogue = TryCast(ParentObject, VeltaNoClassCatalogue)
        Select Case True
            Case ParentObject Is ParentObject.Session
            Case ParentAsClassCatalogue IsNot Nothing
            Case ParentObject Is ParentObject.Session.SavingFolder
            Case Else
                Return True
        End Select
        Return False
    End Function

    Private Function GetUnitInstanceID() As String
        ' For InstanceID "X/Y/Z/", Split gives "X","Y","Z","" with upper bound 3, so element 2 is
        ' taken and "Z/" is returned: the last segment of a slash-terminated ID.
        If (InstanceID = "") Then Return ""
        Dim MyInstanceIDArray() As String = InstanceID.Split("/"c)
        GetUnitInstanceID = MyInstanceIDArray(MyInstanceIDArray.GetUpperBound(0) - 1) & "/"
    End Function

    ''' <summary>
    ''' Returns every non-deleted relational link in this object's subtree that has at least one end
    ''' whose ID is missing from ObjectStructureCollection; a link with both ends inside is left
    ''' out.
    ''' </summary>
    Public Function ListExternalLinks(ByVal ObjectStructureCollection As VeltaNoDictionary) As List(Of VeltaNoRelationalLink)
        Dim Links As New List(Of VeltaNoRelationalLink)
        Dim MyCollection As VeltaNoDictionary = GetSubObjectsCollection(Me)
        For Each MyObject As VeltaNoBaseObject In MyCollection.List
            Dim MyLink As VeltaNoRelationalLink = TryCast(MyObject, VeltaNoRelationalLink)
            If (Not MyLink Is Nothing) AndAlso Not (MyLink.IsDeleted) Then
                ' Example: source ID present and destination ID absent gives True And False =
                ' False, negated to True, so the link is added.
                If Not (ObjectStructureCollection.ContainsKey(MyLink.Source.ID) And ObjectStructureCollection.ContainsKey(MyLink.Destination.ID)) Then _
                    Links.Add(MyLink)
            End If
        Next
        Return Links
    End Function

    ''' <summary>
    ''' Recreates this object's cloneable relations on CatalogueItem, keeping the direction: this
    ''' object as source makes CatalogueItem the new source, this object as destination makes it the
    ''' new destination.
    ''' </summary>
    Protected Function CloneRelationsOnMappedCatalogueItem(ByVal CatalogueItem As VeltaNoWorkObject) As VeltaNoDictionary
        Dim ClonedLinks As New VeltaNoDictionary
        For Each Link As VeltaNoRelationalLink In RelationalLinksToClone()
            Dim LinkedCardinalityRule As String = ""
            ' The cardinality rule is passed by name, and an empty name is passed when the
            ' original link has no rule.
            If Not (Link.CardinalityRule Is Nothing) Then LinkedCardinalityRule = Link.CardinalityRule.Name
            ' A link where this object is neither source nor destination matches no case and is
            ' not recreated.
            Select Case True
                Case (Link.Source Is Me) 'the link in located in the cable list and is to be linked to the destination
                    Dim NewLink As VeltaNoRelationalLink = CatalogueItem.LinkWith(Link.Destination, LinkedCardinalityRule)
                    ClonedLinks.Add(NewLink, "")
                Case (Link.Destination Is Me) 'the link in located in the device list and is to be linked to the source
                    Dim NewLink As VeltaNoRelationalLink = Link.Source.LinkWith(CatalogueItem, LinkedCardinalityRule)
                    ClonedLinks.Add(NewLink, "")
            End Select
        Next
        Return ClonedLinks
    End Function

    ''' <summary>
    ''' Maps the request name to a handler; an unknown name falls back to a plain MoveChild on this
    ''' object, and "MoveDisallowed" returns False without moving anything.
    ''' </summary>
    Public Function ExecuteRowMovingRequest(ByVal MovingRequestFunction As String, ByVal SubRowMovedObject As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        Dim MoveExecuted As Boolean = False
        Select Case MovingRequestFunction
            Case "MoveDisallowed"
                Return MoveExecuted
            Case "MoveSheetClass"
                MoveExecuted = MoveSheetClass(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
            Case "MovePropertyDefinition"
                MoveExecuted = TryExecuteMovePropertyDefinition(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
            Case "MovePLCModuleChannel"
                MoveExecuted = TryExecuteMovePLCModuleChannel(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
            Case "MoveOption"
                MoveExecuted = TryExecuteMoveOption(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
            Case "MoveCableWire"
                MoveExecuted = TryExecuteMoveCableWire(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
            Case Else
                MoveExecuted = MoveChild(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
        End Select
        ' Every branch reports the result of its move.
        Return MoveExecuted
    End Function

    Private Function MoveSheetClass(ByVal SubRowMovedObject As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        ' Sheet class moves are always reported as not executed.
        Return False
    End Function

    Private Function TryExecuteMoveOption(ByVal SubRowMovedObject As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        Dim MyOption As VeltaNoOption = TryCast(SubRowMovedObject, VeltaNoOption)
        If (MyOption Is Nothing) Then Return False
        ' Options can only be reordered when this object is the configuration tools and the moved
        ' option sits directly under its baseline option; the move is then done inside that
        ' option.
        Dim BaseLine As VeltaNoConfigurationTools = TryCast(Me, VeltaNoConfigurationTools)
        If BaseLine Is Nothing Then Return False
        If MyOption.Parent Is BaseLine.BaseLineOption Then
            Return BaseLine.BaseLineOption.MoveChild(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
        End If
        Return False
    End Function

    Private Function TryExecuteMovePLCModuleChannel(ByVal SubRowMovedObject As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        Dim MyConnectionPort As VeltaNoConnectionPort = TryCast(SubRowMovedObject, VeltaNoConnectionPort)
        If MyConnectionPort Is Nothing Then Return False
        ' A channel row is moved by moving its whole connection port group within the group's
        ' parent, not the single port.
        Dim MyConnectionPortGroup As VeltaNoConnectionPortGroup = MyConnectionPort.AssociatedConnectionPortGroup
        If (MyConnectionPortGroup Is Nothing) Then Return False
        Dim DestinationConnectionPort As VeltaNoConnectionPort = TryCast(ObjectAtRequestedPosition, VeltaNoConnectionPort)
        Dim DestinationConnectionPortGroup As VeltaNoConnectionPortgroup = Nothing
        ' If the target row is not a connection port, the destination group stays Nothing and is
        ' passed to MoveChild as such.
        If Not DestinationConnectionPort Is Nothing Then DestinationConnectionPortGroup = DestinationConnectionPort.AssociatedConnectionPortGroup
        MyConnectionPortGroup.Parent.MoveChild(MyConnectionPortGroup, DestinationConnectionPortGroup, RefreshUI)
        ' True is returned once MoveChild has been called, whatever MoveChild itself returns.
        Return True
    End Function

    Private Function TryExecuteMoveCableWire(ByVal SubRowMovedObject As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        Dim MyWire As VeltaNoWire = TryCast(SubRowMovedObject, VeltaNoWire)
        If MyWire Is Nothing Then Return False
        If MyWire.ParentCable Is Nothing Then Return False
        ' Only wires whose top-most cable has no sub-cables can be reordered directly; otherwise
        ' the user is told why and shown the cable structure explorer, and the move is reported as
        ' not executed.
        If MyWire.ParentCable.TopMostCable.AllSubCables.Count = 0 Then
            Return MoveChild(SubRowMovedObject, ObjectAtRequestedPosition, RefreshUI)
        Else
            Session.ShowMessage("The cable this conductor belongs to has a complexe structrue (it has sub-cables), thus the wire can not be moved within the wire list." &
                                    "<br><br>Use the following dialog box to reorganise wires/sub-cables.",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The query is looked up by the name "Cable structure" among the parent cable class's
            ' queries.
            Dim MyQuery As VeltaNoExplorerQuery = MyWire.ParentCable.Class.AllClassQueries()("Cable structure")
            Session.ActiveUI.ShowExplorer(MyWire.ParentCable.TopMostCable, 0, 2, "", MyQuery, True)
            Return False
        End If
    End Function

    Private Function TryExecuteMovePropertyDefinition(ByVal SubRowMovedObject As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        ' Property definitions can only be moved when this object is a class and both rows are
        ' property definitions; the class then performs the move.
        Dim ParentClass As VeltaNoClass = TryCast(Me, VeltaNoClass)
        If (ParentClass Is Nothing) Then Return False
        Dim MovedPropertyDefintion As VeltaNoPropertyDefinition = TryCast(SubRowMovedObject, VeltaNoPropertyDefinition)
        If (MovedPropertyDefintion Is Nothing) Then Return False
        Dim CurrentPropertyDefintion As VeltaNoPropertyDefinition = TryCast(ObjectAtRequestedPosition, VeltaNoPropertyDefinition)
        If (CurrentPropertyDefintion Is Nothing) Then Return False

        Return ParentClass.MovePropertyDefinition(MovedPropertyDefintion, CurrentPropertyDefintion, RefreshUI)
    End Function

    Public Overridable Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        ' By default only the session's saving folder accepts a paste; derived classes override
        ' this to allow other targets.
        If ObjectToPasteOn Is Session.SavingFolder Then Return AllowAsChildStatuses.Allow
        Return AllowAsChildStatuses.Disallow
    End Function

    Public Function GetFullFilePath(Optional ByVal RelativePath As String = Nothing) As String
        'This function returns the path AS IT IS if the file exists or if it is not relative to the catalogue
        'Otherwise, the relative path is returned from the root enviroment folder
        If (RelativePath Is Nothing) Then RelativePath = If(Me.FilePath, "")
        ' An existing file path is returned unchanged before any other check; a missing or blank
        ' FilePath yields "".
        If (File.Exists(RelativePath)) Then Return RelativePath
        If (RelativePath.Trim = "") Then Return ""
        If Not (VeltaNoFileSystem.IsCatalogueRelativePath(RelativePath)) Then Return RelativePath
        Dim MyFullPath As String
        If ([Environment](False) IsNot Nothing) Then
            ' A path that already contains the environment path, compared case-insensitively after
            ' trimming, is used as is, so the prefix is not added twice.
            If RelativePath.Trim.ToUpper.Contains([Environment](True).EnvironmentPath.Trim.ToUpper) Then
                MyFullPath = RelativePath
            Else
                ' The two strings are joined with no separator added, so RelativePath must already
                ' start with one: EnvironmentPath "E" and RelativePath "\r" give "E\r".
                MyFullPath = [Environment](True).EnvironmentPath & RelativePath
            End If
        Else
            ' With no environment, a separator is added between the environments folder and the
            ' default environment name, but none before RelativePath.
            MyFullPath = Session.CurrentEnvironmentsPath & Path.DirectorySeparatorChar & Session.DefaultEnvironment & RelativePath
        End If
        Return MyFullPath
    End Function

#End Region

    Public Shared Function IsObjectAlreadyLoadedInPath(ByVal ParentObject As VeltaNoObject, ByVal ObjectToLoad As VeltaNoWorkObject) As Boolean
        ' True when an object with the same ObjectID already appears in the parent's hierarchical
        ' path; matching is by ObjectID, not by instance.
        Dim ParentHierarchicalPath As VeltaNoDictionary = ParentObject.HierarchicalPathByObjects
        For Each MyObject As VeltaNoObject In ParentHierarchicalPath.List
            If (ObjectToLoad.ObjectID = MyObject.ObjectID) Then Return True
        Next
        Return False
    End Function

    Public Function GetSubVeltaNoObjectsCollection(Optional ByVal ObjectsSoFar As VeltaNoDictionary = Nothing,
                                                  Optional ByVal FullConf As Boolean = False,
                                                  Optional ByVal ForceInstanceLoad As Boolean = False) As VeltaNoDictionary
        ' Collects this object and then its sub-objects depth first, parent before children, into
        ' one dictionary threaded through the recursion.
        If (ObjectsSoFar Is Nothing) Then ObjectsSoFar = New VeltaNoDictionary
        ObjectsSoFar.Add(Me, "")
        ' A file-backed object whose content is not loaded is added but not descended into, unless
        ' ForceInstanceLoad is set.
        If (FilePath <> "") AndAlso Not (LoadResolved) AndAlso Not (ForceInstanceLoad) Then Return ObjectsSoFar
        Dim MyChildrenDictinary As VeltaNoDictionary
        Select Case FullConf
            Case True
                ' FullConf selects the Children(True) overload instead of the default Children.
                MyChildrenDictinary = Me.Children(True)
            Case False
                MyChildrenDictinary = Me.Children
        End Select
        For Each MySubObject As VeltaNoObject In MyChildrenDictinary.List
            ObjectsSoFar = MySubObject.GetSubVeltaNoObjectsCollection(ObjectsSoFar, FullConf, ForceInstanceLoad)
        Next
        Return ObjectsSoFar
    End Function


#Region "Methods cashed ID values"
    Public Sub ReplaceCashedIDValue(ByVal PreviousValue As String, ByVal ReferenceWorkObject As VeltaNoWorkObject, ByVal Scope As VeltaNoNumberingFormat.UniquenessScopes)
        ' Keeps the ID-value caches in step after a work object's ID changes from PreviousValue to
        ' its current, trimmed ID value.
        Dim WorkIDClass As VeltaNoClass = ReferenceWorkObject.Class.GetUniquenessControlClass
        If (WorkIDClass Is Nothing) Then Exit Sub
        Dim ID_PropertyDefinition As IVeltaNoValueHolder = ReferenceWorkObject.WorkIDProperty
        If (ID_PropertyDefinition Is Nothing) Then Exit Sub
        Dim NewWorkIDValue As String = ID_PropertyDefinition.GetValue(ReferenceWorkObject, True)
        NewWorkIDValue = NewWorkIDValue.Trim
        Dim CashedValuesCollection As Dictionary(Of VeltaNoClass, Dictionary(Of String, VeltaNoWorkObject))
        ' Only Global and Local scopes have caches; any other scope leaves the caches unchanged.
        Select Case Scope
            Case VeltaNoNumberingFormat.UniquenessScopes.Global
                CashedValuesCollection = _CashedGlobalSubObjectsIDValues
            Case VeltaNoNumberingFormat.UniquenessScopes.Local
                CashedValuesCollection = _CashedLocalSubObjectsIDValues
            Case Else
                Exit Sub
        End Select
        If (CashedValuesCollection Is Nothing) Then Exit Sub
        For Each CashedDictionary As KeyValuePair(Of VeltaNoClass, Dictionary(Of String, VeltaNoWorkObject)) In CashedValuesCollection
            Dim ParentClass As VeltaNoClass = CashedDictionary.Key
            ' Every cache kept for a class that the work object's uniqueness class is a subclass
            ' of by name is corrected, so one change can touch several caches.
            If (WorkIDClass.IsSubClassOf(ParentClass.Name)) Then
                'Correcting old cashed references
                Dim CashedIDValues As Dictionary(Of String, VeltaNoWorkObject) = CashedDictionary.Value
                If (CashedIDValues.ContainsKey(PreviousValue)) Then
                    Dim ReferencedWorkObject As VeltaNoWorkObject = CashedIDValues.Item(PreviousValue)
                    ' The old key is removed only if it still points to this object; if another
                    ' object owns PreviousValue, its entry is kept.
                    If (ReferencedWorkObject Is ReferenceWorkObject) Then CashedIDValues.Remove(PreviousValue)
                End If
                'Add the new reference if not already done
                If Not CashedIDValues.ContainsKey(NewWorkIDValue) Then CashedIDValues.Add(NewWorkIDValue, ReferenceWorkObject)
            End If
        Next
    End Sub
#End Region

#Region "Methods Children Cashes Control"
    Public Overrides Sub AddToCashes(ByVal ParentObject As VeltaNoObject)
        If (ParentObject Is Nothing) Then Exit Sub
        ' A child keeps its parent's caches current by handing itself to the parent; a Nothing
        ' parent is ignored.
        ParentObject.AddObjectToChildrenCashes(Me)
    End Sub

    Public Overrides Sub RemoveFromCashes(ByVal ParentObject As VeltaNoObject)
        If (ParentObject Is Nothing) Then Exit Sub
        ParentObject.RemoveObjectFromChildrenCashes(Me)
    End Sub

    Public Overrides Function UpdateInCashes(ByVal ParentObject As VeltaNoObject) As VeltaNoBaseObject
        ' The shared cache of connected junctions is cleared on every update before the parent
        ' cache is refreshed.
        VeltaNoTerminalJunction.CashedJunctionsConnectedTo.Clear()
        Return ParentObject.UpdateObjectInChildrenCashes(Me)
    End Function

    ''' <summary>
    ''' Only caches that already exist are updated; a cache that is Nothing is left alone, and an
    ''' object whose ID is already present is not added again.
    ''' </summary>
    Public Overridable Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        'Children Cashe
        If (_CashedChildren IsNot Nothing) AndAlso Not (_CashedChildren.ContainsKey(AddedObject.ID)) Then _CashedChildren.Add(AddedObject, "")
        'Work Objects Children Cashe
        If (_ChildrenWorkObjects IsNot Nothing) Then
            Dim AddedWorkObjectsChild As VeltaNoWorkObject = TryCast(AddedObject, VeltaNoWorkObject)
            If (AddedWorkObjectsChild IsNot Nothing) AndAlso Not (_ChildrenWorkObjects.ContainsKey(AddedWorkObjectsChild.ID)) Then
                _ChildrenWorkObjects.Add(AddedWorkObjectsChild, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removal is by ID check then by object; a work object is removed from the work-object cache
    ''' only when its ID is present there.
    ''' </summary>
    Public Overridable Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        'Children Cashe
        If (_CashedChildren IsNot Nothing) Then
            If (_CashedChildren.ContainsKey(RemovedObject.ID)) Then _CashedChildren.Remove(RemovedObject)
        End If
        'Work Objects Children Cashe
        If (_ChildrenWorkObjects IsNot Nothing) Then
            Dim RemovedWorkObjectsChild As VeltaNoWorkObject = TryCast(RemovedObject, VeltaNoWorkObject)
            If (RemovedWorkObjectsChild IsNot Nothing) AndAlso (_ChildrenWorkObjects.ContainsKey(RemovedWorkObjectsChild.ID)) Then
                _ChildrenWorkObjects.Remove(RemovedWorkObjectsChild)
            End If
        End If
    End Sub

    Public Overridable Function UpdateObjectInChildrenCashes(ByVal ObjectToUpdate As VeltaNoObject) As VeltaNoObject
        ' RefreshObject may return another instance; if it returns the same one, the caches need
        ' no change.
        Dim AddedObject As VeltaNoObject = ObjectToUpdate.RefreshObject
        If (AddedObject Is ObjectToUpdate) Then Return AddedObject
        'Children Cashe
        If (_CashedChildren IsNot Nothing) Then
            If (_CashedChildren.ContainsKey(ObjectToUpdate.ID)) Then
                ' The refreshed object replaces the old one at the same index, so cache order
                ' stays the same: an old object at index 2 is removed and the new one is inserted
                ' at 2.
                Dim MyIndex As Integer = _CashedChildren.List.IndexOf(ObjectToUpdate)
                _CashedChildren.Remove(ObjectToUpdate)
                _CashedChildren.Insert(MyIndex, AddedObject, "")
            End If
        End If
        'Work Objects Children Cashe
        If (_ChildrenWorkObjects IsNot Nothing) Then
            Dim UpdatedWorkObjectsChild As VeltaNoWorkObject = TryCast(ObjectToUpdate, VeltaNoWorkObject)
            If (UpdatedWorkObjectsChild IsNot Nothing) AndAlso (_ChildrenWorkObjects.ContainsKey(UpdatedWorkObjectsChild.ID)) Then
                Dim MyIndex As Integer = _ChildrenWorkObjects.List.IndexOf(ObjectToUpdate)
                _ChildrenWorkObjects.Remove(ObjectToUpdate)
                _ChildrenWorkObjects.Insert(MyIndex, AddedObject, "")
            End If
        End If
        Return AddedObject
    End Function

    Public Overridable Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        If (_CashedLinksAndObjects Is Nothing) Then Exit Sub
        If (_CashedLinksAndObjects.ContainsKey(LinkToAdd)) Then Exit Sub
        ' Each link is stored with the object at its other end relative to this object; a Nothing
        ' cache or an already present link leaves the cache unchanged.
        _CashedLinksAndObjects.Add(LinkToAdd, LinkToAdd.GetLinkedObject(Me))
    End Sub

    Public Overridable Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        If (_CashedLinksAndObjects Is Nothing) Then Exit Sub
        If Not (_CashedLinksAndObjects.ContainsKey(LinkToRemove)) Then Exit Sub
        _CashedLinksAndObjects.Remove(LinkToRemove)
    End Sub
#End Region

#Region "Methods Datastructure"
    'return a true value if the hierarchical path of this object contains the source object
    Public Function IsSubObjectOf(ByVal SourceObject As VeltaNoObject) As Boolean
        ' Matching is by ID in this object's hierarchical path, so any object whose ID appears
        ' there counts.
        Dim ParentsCollection As VeltaNoDictionary = Me.HierarchicalPathByObjects
        If (ParentsCollection.ContainsKey(SourceObject.ID)) Then Return True
        Return False
    End Function

    'delete all references on that Object in relation to the datastructure
    Public Sub RemoveFromDataStructureScope()
        ' An object with no parents is treated as already detached and is left untouched.
        If Me.Parents.Count = 0 Then Exit Sub
        'remove all links
        For Each Link As VeltaNoRelationalLink In _RelationalLinks.List
            Link.RemoveFromDataStructureScope()
        Next
        _RelationalLinks.Clear()

        'remove all children
        For Each Link As VeltaNoCompositionLink In _Children.List
            Link.RemoveFromDataStructureScope()
        Next
        _Children.Clear()

        _Parents.Clear()
        ' Validation status is reset once the object is fully detached.
        Me.ResetValidationStatus(Nothing, Nothing)
    End Sub

    Public Sub RemoveChildFromDataStructure(ByVal ChildLink As VeltaNoCompositionLink)
        _Children.Remove(ChildLink)
        ' Cached values of this object are reset after the child link is removed.
        Me.ResetCashedValues(True, Nothing)
    End Sub

    Public Sub RemoveChildFromDataStructure(ByVal ChildObjectToRemove As VeltaNoObject)
        For Each ChildLink As VeltaNoCompositionLink In _Children.List
            If (ChildLink.Child Is ChildObjectToRemove) Then
                RemoveChildFromDataStructure(ChildLink)
                ' Exit For stops after the first matching link, so the loop does not go on over
                ' _Children after it has been changed.
                Exit For
            End If
        Next
    End Sub

    Public Overridable Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        ' By default the secondary paste target is the root object of the primary target; derived
        ' classes may choose another.
        Return PrimaryPasteParent.RootObject
    End Function
#End Region

    'upgrade the object with its relational links and its compositional children
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        ' Only loaded objects are upgraded beyond the base step.
        If Not (LoadResolved) Then Exit Sub
        'Version examination
        Dim MyTopLevelObject As VeltaNoObject = GetFirstTopExternalReference()
        ' The upgrade is skipped when the top external reference's last upgrade version is not
        ' older than the session version.
        If Not (MyTopLevelObject Is Nothing) AndAlso Not VeltaNoIO.VersionIsOlderThan(MyTopLevelObject.LastVersionUpgrade, VeltaNoSession.Version) Then Exit Sub 'If version examination is posterior to the current version, then current upgrading operation has already been executed

        ' Doubled backslashes are collapsed, but a leading pair is restored: "\\srv\a\\b" becomes
        ' "\srv\a\b", then "\" is prefixed to give "\\srv\a\b".
        If (_FilePath IsNot Nothing) AndAlso (_FilePath.Contains("\\")) Then
            Dim FirstCharacterAreSlashes As Boolean = False
            If _FilePath.Trim.Substring(0, 2) = "\\" Then FirstCharacterAreSlashes = True
            _FilePath = _FilePath.Replace("\\", "\")
            If FirstCharacterAreSlashes Then _FilePath = "\" & _FilePath
        End If
        If Not (IsDeleted) Then
            ' Links and children are visited from the last index down, so if an upgrade removes
            ' its own entry, the indexes still to be visited are unchanged.
            For i As Integer = _RelationalLinks.Count - 1 To 0 Step -1
                Dim RelationalLink As VeltaNoRelationalLink = DirectCast(_RelationalLinks.List(i), VeltaNoRelationalLink)
                RelationalLink.Upgrade()
            Next
            For i As Integer = _Children.Count - 1 To 0 Step -1
                Dim MyChildLink As VeltaNoCompositionLink = DirectCast(_Children.List(i), VeltaNocompositionlink)
                MyChildLink.Upgrade()
            Next
        End If
        ' Root objects saved to a file, except environments, are flagged as upgraded to the
        ' current version.
        If (IsRootObject) AndAlso Not (FilePath.Trim = "") AndAlso (TryCast(Me, VeltaNoEnvironment) Is Nothing) Then FlagCurrentVersionUsed()
    End Sub

    'find the intercept of parenting between two object
    Public Shared Function FindCommonParent(ByVal Object1 As VeltaNoObject, ByVal Object2 As VeltaNoObject) As VeltaNoObject
        Dim CommonParent As VeltaNoObject = Nothing
        Dim HierarchicalPath1 As VeltaNoDictionary = Object1.HierarchicalPathByObjects
        Dim HierarchicalPath2 As VeltaNoDictionary = Object2.HierarchicalPathByObjects
        ' Path 2 is scanned from its last entry backwards, and the first entry whose ID is in path
        ' 1 is returned. For paths R,A,B and R,A,C: C does not match, A does, so A is returned;
        ' Nothing is returned when no entry is shared.
        For i As Integer = HierarchicalPath2.List.Count - 1 To 0 Step -1
            Dim MyObjectInPath2 As VeltaNoBaseObject = HierarchicalPath2.List.Item(i)
            If HierarchicalPath1.ContainsKey(MyObjectInPath2.ID) Then
                CommonParent = DirectCast(MyObjectInPath2, VeltaNoObject)
                Exit For
            End If
        Next
        Return CommonParent
    End Function

#Region "IVeltaNoMenuCaller implementation"


    Public Overridable Function GetTreeViewColumnOrderAndDisplay(ByVal ExplorerQueryName As String) As String
        ' By default no column layout is stored for any query; derived classes override this.
        Return Nothing
    End Function

    ''' <summary>
    ''' By default the layout value is discarded; derived classes override this to store it.
    ''' </summary>
    Public Overridable Sub SetTreeViewColumnOrderAndDisplay(ByVal ExplorerQueryName As String, ByVal Value As String)
    End Sub

#End Region

End Class
