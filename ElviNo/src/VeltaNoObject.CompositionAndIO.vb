Imports System.IO
Imports System.Windows.Forms
Imports ElviNo.VeltaNoIO

Partial Public Class VeltaNoObject
    Inherits VeltaNoBaseObject
    Implements VeltaNoInterfaces.IVeltaNoMenuCaller

#Region "properties"

    ''' <summary>
    ''' Retourne la liste des objets enfants sous forme de liste de link.
    ''' Si la collection des enfants contient même plusieurs fois le même enfant, retourne ce même lien plusieurs fois.
    ''' </summary>
    Public ReadOnly Property ChildrenLinks(Optional ByVal ClonableLinksOnly As Boolean = False) As List(Of VeltaNoCompositionLink)
        Get
            Dim AllLinks As New List(Of VeltaNoCompositionLink)

            '****
            'pour tous les enfants, les ajouter s'ils sont clonables ou toujours si tous les liens sont demandés

            For Each VeltaNoBaseObj As VeltaNoBaseObject In _Children.List
                ' Deleted links are kept here, unlike in RelationalLinksToClone, and a child
                ' linked twice appears twice.
                If ClonableLinksOnly Then
                    If VeltaNoBaseObj.IsObjectClonable Then AllLinks.Add(VeltaNoBaseObj)
                Else
                    AllLinks.Add(VeltaNoBaseObj)
                End If
            Next

            Return AllLinks
        End Get
    End Property

    Private ReadOnly Property RelationalLinksToClone(Optional ByVal ClonableLinksOnly As Boolean = False) As List(Of VeltaNoRelationalLink)
        Get
            Dim TempList As New List(Of VeltaNoRelationalLink)

            '****
            'pour tous les liens de relation, les inscrire s'ils ne sont pas deleted
            For Each VeltaNoBaseObj As VeltaNoBaseObject In _RelationalLinks.List
                If VeltaNoBaseObj.IsDeleted = False Then
                    If ClonableLinksOnly Then
                        If VeltaNoBaseObj.IsObjectClonable Then TempList.Add(VeltaNoBaseObj)
                    Else
                        TempList.Add(VeltaNoBaseObj)
                    End If
                End If
            Next
            Return TempList
        End Get
    End Property

#End Region 'instance properties

#Region "methods"

#Region "Composition management"

    ''' <summary>
    ''' Adds a Child object and link the child to the composition linck
    ''' </summary>
    ''' <param name="Child">child object</param>
    ''' <param name="MustRaiseChildrenChange">True if the treeview etc must be notified</param>
    ''' <param name="OriginalParent">For duplicated objects - treats the parent when it is not the same if the object is put in the same page</param>
    Public Overridable Sub AddAsChild(ByVal Child As VeltaNoObject, Optional ByVal MustRaiseChildrenChange As Boolean = True, Optional ByVal OriginalParent As VeltaNoObject = Nothing, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        ' An existing key for Child.ID ends the call with no undo snapshot and no event.
        If Children.ContainsKey(Child.ID) Then Exit Sub
        Dim IsMove As Boolean = False

        ' A child that already has a parent is detached first. This makes the call a move, and
        ' this object's validation status is reset further down.
        If Child.Parent IsNot Nothing Then
            Child.Parent.RemoveChild(Child, MustRaiseChildrenChange)
            IsMove = True
        End If

        ' The undo snapshot is taken after the detach, which changes the old parent, and
        ' before this object's collection changes.
        SaveObjectForUndo()

        '***
        'add link to the child collection ('ChildrenLinks')
        Dim CompositionLink As New VeltaNoCompositionLink(Me, Child)
        Me._Children.Add(CompositionLink)

        '***
        'add link to the parent collection ('ParentLinks')
        Child.LinkToParentLink(CompositionLink)

        '***
        'assign itself as the child root object
        Dim TempContextObject As VeltaNoObject = RootObject
        Child.SetContext(TempContextObject)

        'add an entry to the cash collection if it did not exists yet
        Child.AddToCashes(Me)

        If IsMove Then
            Me.ResetValidationStatus()
        End If

        Dim WorkObjectChild As VeltaNoWorkObject = TryCast(Child, VeltaNoWorkObject)
        If WorkObjectChild IsNot Nothing Then WorkObjectChild.SetContextualRevisionIfRequired()

        ' The event is raised last, so handlers see the link, context and cache entry already
        ' in place.
        If MustRaiseChildrenChange Then RaiseEvent_ObjectChildAdded(Child)
    End Sub

    ''' <summary>
    ''' On cree un nouveau link analogue au Link qui a été deleted, qui est donc quasi-identique. 
    ''' Le principe est d'ajouter ce nouveau parent sans perdre l'ancien lien soft deleted
    ''' 
    ''' </summary>
    ''' <param name="ClonedObject"></param>
    ''' <param name="ObjectToReplace"></param>
    Public Overridable Sub AddClonedObjectAsChild(ByVal ClonedObject As VeltaNoObject,
                                                  Optional ByVal ObjectToReplace As VeltaNoObject = Nothing,
                                                  Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing,
                                                  Optional ByVal SkipConfSetting As Boolean = False)

        ' Unlike AddAsChild, there is no duplicate check, no detach from a current parent and
        ' no child-added event; SetObjectHasChanged is called instead.
        SaveObjectForUndo()

        '***
        'ajoute un nouveau lien composant vers le nouveau fils dupliqué
        Dim ChildCompositionLink As VeltaNoCompositionLink = New VeltaNoCompositionLink(Me, ClonedObject)

        '*** Retourne l'indexe de l'objet originel (a remplacer) dans le parent. Le nouvel objet sera inséré à cet indexe.
        Dim TargetChildIndex As Integer = GetChildIndex(ObjectToReplace)
        ' The new link is inserted at the index ObjectToReplace holds, and the original link
        ' stays in _Children. GetChildIndex gives -1 when ObjectToReplace is Nothing or not a
        ' child, and that value is passed on unchanged.
        _Children.Insert(TargetChildIndex, ChildCompositionLink)

        '*** Ajoute un  lien pointé vers le nouveau parent dans le fils.
        ClonedObject.LinkToParentLink(ChildCompositionLink)

        '*** Assign to current tools
        ClonedObject.SetContext(RootObject)

        '*** On vérifie si le fils est déjà dans la liste, s'il n'y est pas on l'ajoute avec cette methode (qui ajoute le parentID dans la cach pour ce Fils). 
        ClonedObject.AddToCashes(Me)

        '*** Make sure the config is forced right
        If RootObject IsNot Nothing Then
            Dim RootConfigurationTools As VeltaNoConfigurationTools = RootObject.ConfigurationTools
            ClonedObject.AssignToCurrentRev(RootConfigurationTools)
            ' The revision is always applied when a root exists, while SkipConfSetting skips
            ' only the active leaf options. Without a root, neither is applied.
            If Not SkipConfSetting Then ClonedObject.AssignToActiveLeafOptions(RootConfigurationTools)
        End If

        '*** Force the parent to refresh and save its composition
        SetObjectHasChanged()

        Dim CloneWorkObject As VeltaNoWorkObject = TryCast(ClonedObject, VeltaNoWorkObject)
        If CloneWorkObject IsNot Nothing Then CloneWorkObject.SetContextualRevisionIfRequired()
    End Sub

    ''' <summary>
    ''' Retourne l'indexe de l'objet enfant (ChildObject) sous forme de 0-array si ou connait l'enfant, et -1 sinon.
    ''' </summary>
    ''' <param name="ChildObject"></param>
    Public Function GetChildIndex(ByVal ChildObject As VeltaNoObject) As Integer
        Dim DefaultValue As Integer = -1

        If ChildObject Is Nothing Then Return DefaultValue

        Try

            ' Matching is by reference, and deleted links are not skipped. When the same child
            ' is linked more than once, the first link wins.
            For Each ChildCompositionLink As VeltaNoCompositionLink In _Children.List
                If ChildCompositionLink.Child Is ChildObject Then
                    Return _Children.List.IndexOf(ChildCompositionLink)
                End If
            Next

        Catch ex As Exception
            ' Any exception is reported as -1, the same result as not found.
            Return -1
        End Try

        Return DefaultValue
    End Function

    ''' <summary>
    ''' Remove the 'Child' child object object
    ''' </summary>
    ''' <param name="Child">Child object to remove</param>
    Public Overridable Function RemoveChild(ByVal Child As VeltaNoObject, Optional ByVal MustRaiseRefresh As Boolean = True) As Boolean
        For Each ChildBaseObj As VeltaNoBaseObject In _Children.List
            Dim CompositionLink As VeltaNoCompositionLink = CType(ChildBaseObj, VeltaNoCompositionLink)

            ' Invalid links and links to an invalid child are skipped, so an already invalid
            ' child returns False.
            If CompositionLink.IsValid And (CompositionLink.Child IsNot Nothing AndAlso CompositionLink.Child.IsValid) Then
                If CompositionLink.Child Is Child Then
                    ' Only the first valid link to Child is deleted, and it stays in
                    ' _Children. Any duplicate link remains.
                    CompositionLink.DeleteObject(MustRaiseRefresh)

                    ResetCashedValues(False)
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function RemoveParent(ByVal Parent As VeltaNoObject, Optional ByVal RaiseRefresh As Boolean = True) As Boolean
        For Each ParentBaseObj As VeltaNoBaseObject In _Parents.List
            Dim CompositionLink As VeltaNoCompositionLink = CType(ParentBaseObj, VeltaNoCompositionLink)

            If CompositionLink.IsValid And CompositionLink(False).IsValid Then
                If CompositionLink(False) Is Parent Then
                    ' The link is deleted without raising its own refresh. Only Parent is
                    ' notified, and only when RaiseRefresh is set.
                    CompositionLink.DeleteObject(False)

                    If RaiseRefresh Then
                        Parent.RaiseEvent_ObjectChildrenChanged()
                    End If

                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Public Function UnlinkToParentLink() As Boolean
        SaveObjectForUndo()

        ' Only this object's side is dropped; the parents' _Children still hold the links. The
        ' result is always False.
        _Parents = New VeltaNoDictionary
        Return False
    End Function

    Public Overridable Sub LinkToParentLink(ByVal Link As VeltaNoCompositionLink)
        ' A link already present by ID is ignored, and no undo snapshot is taken.
        If Not _Parents.ContainsKey(Link.ID) Then
            SaveObjectForUndo()

            _Parents.Add(Link)
        End If
    End Sub

    ''' <summary>
    ''' Returns the links to the given parent, or Nothing if no parent is given
    ''' </summary>
    ''' <param name="CurrentParent"></param>
    Public Function GetParentLink(ByVal CurrentParent As VeltaNoObject) As VeltaNoDictionary
        Dim Links As New VeltaNoDictionary

        If CurrentParent Is Nothing Then Return Nothing

        For Each ChildBaseObj As VeltaNoBaseObject In _Parents.List
            Dim CompositionLink As VeltaNoCompositionLink = CType(ChildBaseObj, VeltaNoCompositionLink)

            ' There is no validity check, so deleted links to CurrentParent are returned too.
            ' No match gives an empty dictionary, not Nothing.
            If CompositionLink(False) Is CurrentParent Then
                Links.Add(CompositionLink)
            End If
        Next

        Return Links
    End Function

    Public Sub RemoveChildLink(ByVal ChildLink As VeltaNoCompositionLink)
        ' The entry is removed outright, with no undo snapshot and no event, unlike
        ' RemoveChild.
        If _Children.ContainsKey(ChildLink.ID) Then _Children.Remove(ChildLink)
    End Sub

#End Region 'Contained Objects lists management

#Region "IO"

    Public Overridable Sub Cut(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False, Optional ByVal ResetFunctionCall As Boolean = True)
        Dim CanCut As Boolean
        ' Cases are tested in order, so an object that is both system and read only gets the
        ' system message.
        Select Case True
            Case Me.IsSystem
                CanCut = False
                Session.ShowMessage(Me.DisplayedLabel + " is a system object.  It can not be cut.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case Me.ReadOnly
                CanCut = False
                Session.ShowMessage(Me.DisplayedLabel + " is a read only.  It can not be cut.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case Else
                CanCut = True
        End Select

        If Not CanCut Then
            ' A refused cut also clears the clipboard's copied objects.
            Session.ClipBoard.CopiedObjets.Clear()
            Exit Sub
        End If

        '*****
        'Attention l'objet en cours de copy est placé temporairement dans la clipboard du session.
        'Le parent de l'objet copié sera mis à jour quand l'objet sera réellement dupliqué lors du paste de l'objet. 
        Session.ClipBoard.Cut(Me, ClearCopiedObjectList, ForceCTRLPressed, ResetFunctionCall)

    End Sub

    Public Overridable Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        Session.ClipBoard.Copy(Me, False, ClearCopiedObjectList, ForceCTRLPressed)
    End Sub

    Public Overridable Sub InternalCopy()
        Session.ClipBoard.InternalCopy(Me)
    End Sub

    ''' <summary>
    ''' CLIPBOARD : Pastes the object or object in the object.
    ''' The object member that you call this method with is the destination parent object.
    ''' </summary>
    ''' <remarks>Warning : It does not raise the object added to parents event.</remarks>
    Public Overridable Function Paste(Optional ByVal WithOptions As Boolean = False, Optional ByVal InternalCopy As Boolean = False, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        Dim OutputObjects As List(Of VeltaNoObject) = Session.ClipBoard.Paste(Me, WithOptions, InternalCopy, RaiseRefresh, GraphicalContext, True)

        If OutputObjects IsNot Nothing Then
            For Each Copied As VeltaNoObject In OutputObjects
                ' Every pasted object loses IsSystem and ReadOnly, so it can be cut even when
                ' its source could not. Nothing from the clipboard is returned as is.
                Copied.IsSystem = False
                Copied.ReadOnly = False
            Next
        End If

        Return OutputObjects
    End Function

#End Region 'IO

#Region "File IO"
    Public Overrides Function SaveToFile(ByRef Writer As BinaryWriter) As Boolean
        ' The tools ID is written after the base fields and must stay last, matching the
        ' ReadString in LoadFromStream.
        SaveToFile = MyBase.SaveToFile(Writer)

        'Technic : write the OP tools id to load the link after being loaded
        If _LoadResolved Or Me.ContextObject IsNot Nothing Then
            If _ChildConfigurationTools IsNot Nothing Then
                Writer.Write(_ChildConfigurationTools.ID)
            Else
                ' An empty string is still written so every record carries this field for the
                ' reader.
                Writer.Write("")
            End If
        Else
            ' BinaryWriter.Write(String) throws on Nothing. This branch writes back the ID
            ' read at load when references were never resolved and no context object is set.
            If _ChildConfigurationToolsId Is Nothing Then _ChildConfigurationToolsId = ""
            Writer.Write(_ChildConfigurationToolsId)
        End If
    End Function
#End Region ' File IO

#Region "Dynamic IO"

    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoLoadedObjectStatuses


        ' The base fields must be read first, in the order SaveToFile wrote them.
        LoadFromStream = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)


        '#TECH : On assigne l'ID de l'instance pour pouvoir lier les liens, qui est en fait l'ID de l'objet de base, la ou le page file est stocké, avec l'indexe de l'objet courant dans le fichier.
        'Le but est de differencier deux objet ayant le même indexe dans deux VeltanoFiles differents
        _ChildConfigurationToolsId = AppendIDs(CurrentInstanceID, Reader.ReadString)

    End Function
#End Region

#Region "Referencation after load"
    ''' <summary>
    ''' Reset all references to unexisting objects
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ByVal ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        ' When the base step fails, False is returned and the pending ID is kept.
        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False

        '****
        'interne : Load from walk through
        If LoadedVeltaNoBaseObjects.ContainsKey(_ChildConfigurationToolsId) Then
            _ChildConfigurationTools = DirectCast(LoadedVeltaNoBaseObjects.Item(_ChildConfigurationToolsId, -1), VeltaNoConfigurationTools)
        End If

        ' The pending ID is cleared whether or not it was found. An ID missing from
        ' LoadedVeltaNoBaseObjects leaves _ChildConfigurationTools as it was.
        _ChildConfigurationToolsId = Nothing

        Return True
    End Function

#End Region

    Public Sub ClearRelationPlaceHolders()
        _RelationalLinks.ClearPlaceHolders()
    End Sub

#Region "Object management"

    ''' <summary>
    ''' Compare if the 'SourceObject' and the current object have the same attributes (for conf, islocked etc)
    ''' Used for paste conf only
    ''' </summary>
    ''' <param name="SourceObject"></param>
    Public Overrides Function CompareWith(ByVal SourceObject As VeltaNoBaseObject) As Boolean

        If Not MyBase.CompareWith(SourceObject) Then Return False

        Dim CompareObject As VeltaNoObject = TryCast(SourceObject, VeltaNoObject)
        If CompareObject Is Nothing Then Return False

        If CompareObject.ChildConfigurationTools Is Nothing Then
            If ChildConfigurationTools IsNot Nothing Then Return False
        End If

        If ChildConfigurationTools Is Nothing Then
            If CompareObject.ChildConfigurationTools IsNot Nothing Then Return False
        End If

        ' After the two checks above, both tools are Nothing or both are set, so reading
        ' ChildConfigurationTools.ID here cannot hit Nothing.
        If CompareObject.ChildConfigurationTools IsNot Nothing Then
            If CompareObject.ChildConfigurationTools.ID <> ChildConfigurationTools.ID Then Return False
        End If

        '****
        'parents
        If _Parents.Count <> CompareObject._Parents.Count Then Return False

        ' Parents are compared by position, so the same parents in a different order make the
        ' objects differ.
        For i As Integer = 0 To _Parents.Count - 1
            Dim compositelink1 As VeltaNoCompositionLink = CType(_Parents.List.Item(i), VeltaNoCompositionLink)
            Dim compositelink2 As VeltaNoCompositionLink = CType(CompareObject._Parents.List.Item(i), VeltaNoCompositionLink)

            If compositelink1(False).ID <> compositelink2(False).ID Then Return False
        Next

        '****
        'children
        If _Children.Count <> CompareObject._Children.Count Then Return False

        For i As Integer = 0 To _Children.Count - 1
            Dim compositelink1 As VeltaNoCompositionLink = CType(_Children.List.Item(i), VeltaNoCompositionLink)
            Dim compositelink2 As VeltaNoCompositionLink = CType(CompareObject._Children.List.Item(i), VeltaNoCompositionLink)

            If compositelink1.Child.ID <> compositelink2.Child.ID Then Return False
        Next

        '****
        'Links
        If _RelationalLinks.Count <> CompareObject._RelationalLinks.Count Then Return False
        For i As Integer = 0 To _RelationalLinks.Count - 1
            Dim Relink1 As VeltaNoRelationalLink = CType(_RelationalLinks.List.Item(i), VeltaNoRelationalLink)
            Dim Relink2 As VeltaNoRelationalLink = CType(CompareObject._RelationalLinks.List.Item(i), VeltaNoRelationalLink)

            ' Relational links match when source and destination IDs match at the same
            ' position. No other link field is compared.
            If Relink1.Source.ID <> Relink2.Source.ID Then Return False
            If Relink1.Destination.ID <> Relink2.Destination.ID Then Return False
        Next

        Return True
    End Function

#End Region

#Region "Snapshoting"


    ''' <summary>
    ''' Make the object attributes snapshot
    ''' </summary>
    ''' <param name="ObjectSnapShot"></param>
    ''' <param name="ForSaveOrCopy"></param>
    ''' <param name="VeltaNoMagic">The magic key that allows to read/write content</param>
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot

        ' The four entries added here (parents, children, relational links, configuration
        ' tools) must keep this order and count. ReadObjectSnapShot reads them back by
        ' position after the base entries.
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)

        'Compositions --------------------------------------------------
        If ForSaveOrCopy Then
            ' For save or copy, only IDs go in. The tools entry is its ID, or an empty string
            ' when there is none.
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_Parents))

            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_Children))

            'Links --------------------------------------------------
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_RelationalLinks))

            'Than save the object configuration tools 
            If Not _ChildConfigurationTools Is Nothing Then
                ObjectSnapShot.Add(_ChildConfigurationTools.ID)
            Else
                ObjectSnapShot.Add("")
            End If

        Else

            'Compositions --------------------------------------------------
            If _Parents IsNot Nothing Then
                ' For undo, dictionaries built from the live collections are stored. A missing
                ' collection still adds an empty one, so the entry count stays the same.
                ObjectSnapShot.Add(New VeltaNoDictionary(_Parents))
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary)
            End If

            If _Children IsNot Nothing Then
                Dim TempCollection As New VeltaNoDictionary(_Children)
                ObjectSnapShot.Add(TempCollection)
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary)
            End If

            'Links --------------------------------------------------
            If _RelationalLinks IsNot Nothing Then
                If _RelationalLinks IsNot Nothing Then
                    ObjectSnapShot.Add(New VeltaNoDictionary(_RelationalLinks))
                End If
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary)
            End If

            'Than save the object configuration tools 
            If Not _ChildConfigurationTools Is Nothing Then
                ' The tools object itself is stored for undo, and Nothing still takes a slot
                ' to keep later positions aligned.
                ObjectSnapShot.Add(_ChildConfigurationTools)
            Else
                ObjectSnapShot.Add(Nothing)
            End If

        End If

        Return ObjectSnapShot

    End Function

    ''' <summary>
    ''' Reads the object attributes snapshot to reload the memento bevaviour (used for undo/redo)
    ''' </summary>
    ''' <param name="VeltaNoMagic">Allows to use hashcodes and format to encyrpt save data</param>
    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot,
                                                 ByVal VeltaNoMagic As Boolean,
                                                 Optional ByVal ForLoadOrCopy As Boolean = False,
                                                 Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing,
                                                 Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing,
                                                 Optional ByVal ReferencedInstanceID As String = "",
                                                 Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing
                                                 ) As VeltaNoSnapShot

        ' The base entries are read first. The branch must match the one that made the
        ' snapshot, with ForLoadOrCopy pairing with ForSaveOrCopy, or entries are cast to the
        ' wrong type.
        ReadObjectSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)

        'Compositions --------------------------------------------------
        If ForLoadOrCopy Then
            ' Entries are read in the order MakeObjectSnapShot wrote them: parents, children,
            ' relational links, then the tools ID.
            _Parents = ConvertListOfGuidsInVeltaNoDictionary(ObjectSnapShot.ReadItem, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _Children = ConvertListOfGuidsInVeltaNoDictionary(ObjectSnapShot.ReadItem, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)

            'Links --------------------------------------------------
            _RelationalLinks = ConvertListOfGuidsInVeltaNoDictionary(ObjectSnapShot.ReadItem, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)

            'Configuration
            'Technic : write the OP tools id to allow to load the link after being loaded
            Dim InstanceUniqueID As String = CStr(ObjectSnapShot.ReadItem)
            _ChildConfigurationTools = SetReference(InstanceUniqueID, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)

        Else

            'Compositions --------------------------------------------------
            _Parents = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)

            ' On undo, the stored dictionaries become the live collections directly.
            _Children = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)

            'Links --------------------------------------------------
            _RelationalLinks = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)

            'Config
            _ChildConfigurationTools = CType(ObjectSnapShot.ReadItem, VeltaNoConfigurationTools)

        End If
    End Function

#End Region ' memento

    ''' <summary>
    ''' Empties the parents/children collections (not the backup tho)
    ''' </summary>
    Public Sub ResetParentsAndChildrenOnClonedObject()
        ' Relational links are left as they are; only parents and children start empty.
        _Parents = New VeltaNoDictionary
        _Children = New VeltaNoDictionary
    End Sub

    ''' <summary>
    ''' Gerer le fait que Link est deja dans la collection.
    ''' </summary>
    ''' <param name="Link">Link to add</param>
    ''' <param name="SkipSaveForUndo"></param>
    Public Sub AddToChildrenLinks(ByVal Link As VeltaNoCompositionLink, ByVal SkipSaveForUndo As Boolean, Optional ByVal InsertAfterLink As VeltaNoCompositionLink = Nothing)
        If Not _Children.ContainsKey(Link.ID) Then
            If Not SkipSaveForUndo Then SaveObjectForUndo()
            If InsertAfterLink Is Nothing Then
                _Children.Add(Link)
            Else
                ' Link goes in at the index InsertAfterLink currently holds in _Children.
                _Children.Insert(_Children.List.IndexOf(InsertAfterLink), Link)
            End If

        End If
    End Sub

    Public Sub AddToChildrenLinks(ByVal Link As VeltaNoCompositionLink, ByVal Position As Integer, ByVal SkipSaveForUndo As Boolean)
        If Not _Children.ContainsKey(Link.ID) Then
            If Not SkipSaveForUndo Then SaveObjectForUndo()
            ' Position -1 appends. Any other value is passed to Insert as is.
            If Position = -1 Then
                _Children.Add(Link)
            Else
                _Children.Insert(Position, Link)
            End If

        End If
    End Sub

    Public Sub AddToParentsLinks(ByVal Link As VeltaNoCompositionLink, ByVal Position As Integer, ByVal SkipSaveForUndo As Boolean)
        If Not _Parents.ContainsKey(Link.ID) Then
            If Not SkipSaveForUndo Then SaveObjectForUndo()
            If Position = -1 Then
                _Parents.Add(Link)
            Else
                _Parents.Insert(Position, Link)
            End If

            ' An object with a blank FilePath takes the incoming link's InstanceID, and
            ' FilePath must not be Nothing here. The overload without Position never does
            ' this.
            If Me.FilePath.Trim = "" AndAlso Link.InstanceID <> Me.InstanceID Then
                Me._InstanceID = Link.InstanceID
            End If

        End If
    End Sub

    Public Sub AddToParentsLinks(ByVal Link As VeltaNoCompositionLink, ByVal SkipSaveForUndo As Boolean)
        If Not _Parents.ContainsKey(Link.ID) Then
            If Not SkipSaveForUndo Then SaveObjectForUndo()
            _Parents.Add(Link)
        End If
    End Sub

    Public Sub AddToLinkedObjects(ByVal Link As VeltaNoRelationalLink, Optional ByVal Index As Integer = -1)
        ' A duplicate ID is ignored before any undo snapshot. Cached links and objects are
        ' reset after each real add.
        If _RelationalLinks.ContainsKey(Link.ID) Then Exit Sub
        SaveObjectForUndo()

        If Index = -1 Then
            _RelationalLinks.Add(Link)
        Else
            _RelationalLinks.Insert(Index, Link)
        End If

        ResetCachedLinksAndObjects()
    End Sub

    Public Sub SetLoadedLink(ByVal Link As VeltaNoRelationalLink, ByVal Position As Integer)
        If _RelationalLinks.ContainsKey(Link.ID) Then Exit Sub
        ' This runs during load: no undo snapshot is taken and no cache is reset.
        _RelationalLinks.Position(Link, Position)
    End Sub

#End Region ' methods

#Region "Get or Edit ContextObject"

    ''' <summary>
    ''' Retourne l'objet avec les bonnes conf pour editer l'objet, ou bien la version editée s'il existe deja.
    ''' </summary>
    ''' <param name="ContextualConfigurationTools"></param>
    ''' <param name="RevOnly"></param>
    Protected Overridable Function GetEditableObject(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, Optional ByVal RevOnly As Boolean = False) As VeltaNoObject
        '*****
        'recupere le parent de l'objet pour changer les liens de composition parents/children
        Dim PreviousParent As VeltaNoObject = Me.Parent

        '*****
        'recupere tous les liens de composition
        Dim CloneOnly As Boolean = True
        ' Links are gathered from Me before the revision object exists, and these lists, not
        ' Me's later state, drive the transfer. Only clonable links are taken, and relational
        ' links also leave out deleted ones.
        Dim ParentCompositionLinks As List(Of VeltaNoCompositionLink) = Me.ParentLinks(CloneOnly)
        Dim ChildrenCompositionLinks As List(Of VeltaNoCompositionLink) = Me.ChildrenLinks(CloneOnly)
        Dim UndeletedLinkCollection As List(Of VeltaNoRelationalLink) = Me.RelationalLinksToClone(CloneOnly)

        '*****
        'Creer l'objet revision pour le current OP
        Dim ColoredObject As VeltaNoObject = DirectCast(GetOrCreateObjectBornedForCurrentRev(ContextualConfigurationTools, False), VeltaNoObject)
        ' Nothing from the revision step ends the call with Nothing and no link changes.
        If ColoredObject Is Nothing Then Return Nothing

        '****
        'transfer all the links and childrens to the new object

        'Empty the parent and children collections in the new object in this case
        If Not (ColoredObject Is Me) Then
            ' The new object's parents and children are emptied first so that only the links
            ' recreated below remain. Its relational links are not cleared here.
            ColoredObject.ResetParentsAndChildrenOnClonedObject()
            For Each UndeletedLink As VeltaNoRelationalLink In UndeletedLinkCollection
                UndeletedLink.GetOrCreateObjectBornedForCurrentRev(ContextualConfigurationTools, ColoredObject, Me, True)
            Next
            For Each CompositionLink As VeltaNoCompositionLink In ChildrenCompositionLinks
                CompositionLink.GetOrCreateCompositionLinkBornedForCurrentRev(ContextualConfigurationTools, ColoredObject, Nothing, True)
            Next
            For Each CompositionLink As VeltaNoCompositionLink In ParentCompositionLinks
                ' Parent links are rebuilt with each link's own configuration tools, not with
                ' ContextualConfigurationTools.
                CompositionLink.GetOrCreateCompositionLinkBornedForCurrentRev(CompositionLink.ConfigurationTools(CompositionLink), Nothing, ColoredObject, True)
            Next

            ' The parent cache entry moves from Me to the new object. PreviousParent was read
            ' before any link moved, and it is Nothing when Me has no parent.
            RemoveFromCashes(PreviousParent)
            ColoredObject.AddToCashes(PreviousParent)
        End If

        If RevOnly Then
            ' With RevOnly and a new revision object, Me must have a parent, since
            ' ResetValidationStatus is called on it without a check.
            If Not (ColoredObject Is Me) Then PreviousParent.ResetValidationStatus()
            Return ColoredObject
        End If

        '****
        'recupere tous les liens de composition
        ParentCompositionLinks = ColoredObject.ParentLinks(CloneOnly)
        ' The option stage starts from the revision object's links as they stand after the
        ' transfer above, not from Me's.
        ChildrenCompositionLinks = ColoredObject.ChildrenLinks(CloneOnly)
        UndeletedLinkCollection = ColoredObject.RelationalLinksToClone(CloneOnly)

        '*****
        'Creer l'objet revision pour l'option contexte correspondant au lien coloriant l'objet (le lien est deleté mais conserve le laead qui a crée la colorization)
        Dim OptionedObject As VeltaNoObject = DirectCast(ColoredObject.GetorCreateObjectBornedForActiveOptions(ContextualConfigurationTools, False), VeltaNoObject)

        '****
        'transfer all the links and childrens to the new object

        'Empty the parent and children collections in the new object in this case
        If Not (OptionedObject Is ColoredObject) Then
            ' When the option lookup returns the revision object itself, no links move and
            ' that object is returned.
            OptionedObject.ResetParentsAndChildrenOnClonedObject()
            For Each UndeletedLink As VeltaNoRelationalLink In UndeletedLinkCollection
                UndeletedLink.GetorCreateObjectBornedForActiveOptions(ContextualConfigurationTools, OptionedObject, ColoredObject, True)
            Next
            For Each CompositionLink As VeltaNoCompositionLink In ChildrenCompositionLinks
                CompositionLink.GetorCreateCompositionLinkBornedForActiveOptions(ContextualConfigurationTools, OptionedObject, Nothing, True)
            Next
            For Each CompositionLink As VeltaNoCompositionLink In ParentCompositionLinks
                CompositionLink.GetorCreateCompositionLinkBornedForActiveOptions(CompositionLink.ConfigurationTools(CompositionLink), Nothing, OptionedObject, True)
            Next

            ' The parent cache entry moves again, from the revision object to the option
            ' object.
            ColoredObject.RemoveFromCashes(PreviousParent)
            OptionedObject.AddToCashes(PreviousParent)
        End If

        Return OptionedObject
    End Function

    Public Overrides Function GetSubObjectsCollection(ByVal RootObject As VeltaNoObject,
                                                      Optional ByVal SubObjectsCollection As VeltaNoDictionary = Nothing,
                                                      Optional ByVal ValidObjectsOnly As Boolean = False,
                                                      Optional ByVal ForSave As Boolean = False,
                                                      Optional ByVal FullConf As Boolean = False) As VeltaNoDictionary

        If SubObjectsCollection Is Nothing Then SubObjectsCollection = New VeltaNoDictionary

        '*****
        'If valid obejcts only and the object is not yet saved or compacted, exit
        If ValidObjectsOnly Then
            ' An invalid object returns the collection unchanged, so none of its links or
            ' children are visited.
            If IsValid = False Then Return SubObjectsCollection
            ' Once an object has an InstanceID, the validity filter is switched off for it and
            ' for everything reached below it, since the flag is passed on to links and
            ' children.
            If InstanceID <> "" Then ValidObjectsOnly = False
        End If

        ' Deleted objects are skipped along with their whole subtree. The ID check stops an
        ' object reached through several parents from being added or walked twice.
        If Not IsDeleted And Not SubObjectsCollection.ContainsKey(ID) Then

            SubObjectsCollection.Add(Me)

            ' Add the undeleted relational links
            For Each Link As VeltaNoRelationalLink In _RelationalLinks.List
                If Link IsNot Nothing AndAlso (Not Link.IsDeleted And Not Link.IsCorrupted) AndAlso Not SubObjectsCollection.ContainsKey(Link.ID) Then

                    ' Relational links are visited before the children. A link from this
                    ' object to one of its own children therefore finds the child still
                    ' missing here and goes through the partial branch. With both ends already
                    ' present, the link is walked with ForSave and FullConf forced off.
                    If SubObjectsCollection.ContainsKey(Link.Source.ID) And SubObjectsCollection.ContainsKey(Link.Destination.ID) Then
                        SubObjectsCollection = Link.GetSubObjectsCollection(RootObject, SubObjectsCollection, ValidObjectsOnly, False, False)
                    Else
                        ' On ajoute le lien uniquement si on fait une conf complete ,une sauvegarde de page ou si l'objet d'origine est valide.
                        If Not FullConf AndAlso (Link(False, False) And Not ForSave) Then
                            Dim ParentObject As VeltaNoObject = Nothing
                            If SubObjectsCollection.ContainsKey(Link.Source.ID) Then
                                ParentObject = Link.Destination
                            Else
                                ParentObject = Link.Source
                            End If

                            ' ParentObject is Destination when Source is already collected,
                            ' else Source. With FullConf and ForSave both off and Link(False,
                            ' False) true, the link is kept only if that end is valid. In
                            ' every other case it is added without that check.
                            If ParentObject.IsValid Then
                                SubObjectsCollection.Add(Link)
                            End If
                        Else
                            SubObjectsCollection.Add(Link)
                        End If

                    End If
                End If
            Next

            '***
            'Children
            For Each ChildBaseObj As VeltaNoBaseObject In _Children.List
                SubObjectsCollection = DirectCast(ChildBaseObj, VeltaNoCompositionLink).GetSubObjectsCollection(RootObject, SubObjectsCollection, ValidObjectsOnly, ForSave, FullConf)
            Next
        End If


        Return SubObjectsCollection
    End Function

#End Region 'ContextObject

End Class
