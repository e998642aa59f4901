Imports WW

Partial Public Class VeltaNoSequence
    Inherits VeltaNoObject

    ''' <summary>
    ''' blank constructor for Blank new object creation
    ''' </summary>
    ''' <param name="BlankCreationFlag"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The order is kept in its own dictionary built from OriginalOrder, and Type is fixed here
    ''' and only changed again by copying or loading.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Type As Types, ByVal OriginalOrder As VeltaNoDictionary)
        MyBase.New(Parent, True, True, True)
        _Type = Type
        _Order = New VeltaNoDictionary(OriginalOrder)
    End Sub

    Public ReadOnly Property Order As VeltaNoDictionary
        Get
            Return _Order
        End Get
    End Property

    Public ReadOnly Property Type As Types
        Get
            Return _Type
        End Get
    End Property


    ''' <summary>
    ''' Returns the current order of children objects
    ''' </summary>
    ''' <param name="SourceObjects"></param>
    ''' <returns></returns>
    Public Function GetOrder(ByVal SourceObjects As VeltaNoDictionary) As VeltaNoDictionary
        'Create a hashset of all existing objects
        Dim HashOfAllSourceObjects As New HashSet(Of VeltaNoBaseObject)

        'create the corrected order dictionary
        Dim CorrectedOrder = New VeltaNoDictionary()
        ' OrderChanged becomes True only when a clone replaces an original entry. Dropped or
        ' newly appended objects alone leave _Order untouched and appear only in the returned
        ' dictionary.
        Dim OrderChanged = False
        'first check the objects in the order collection
        For Each MovedObject As VeltaNoBaseObject In Order.List
            ' The object as stored in the order is kept so a clone substitution can be
            ' detected below.
            Dim OriginalObject = MovedObject

            'check if we have a cloned object for the moved object
            MovedObject = MovedObject.GetFirstValidClonedSibbling()

            Dim MovedObjectIsValid = False

            ' Select Case True tests the cases from the top, so the Nothing test runs before
            ' case 2 reads MovedObject.ID.
            Select Case True

                'Condition 1: The moved object has no clone
                Case MovedObject Is Nothing
                    MovedObjectIsValid = False

                'Condition 2: The clone is already listed in the order
                Case OriginalObject IsNot MovedObject AndAlso Order.ContainsKey(MovedObject.ID)
                    MovedObjectIsValid = False

                Case Else
                    MovedObjectIsValid = True
            End Select

            ' Entries no longer present in SourceObjects are left out of the result, so the
            ' result never holds an object missing from SourceObjects.
            If SourceObjects.List.Contains(MovedObject) AndAlso MovedObjectIsValid Then
                CorrectedOrder.Add(MovedObject, MovedObject.ID)
                If OriginalObject IsNot MovedObject Then OrderChanged = True
            End If
        Next

        'then check if there are new objects not listed in the order
        For Each SourceObject As VeltaNoBaseObject In SourceObjects.List
            ' Unordered source objects go at the end in SourceObjects order. For example, an
            ' order of B, A with sources A, B, C gives B, A, C.
            If Not CorrectedOrder.List.Contains(SourceObject) Then CorrectedOrder.Add(SourceObject, SourceObject.ID)

        Next

        ' _Order is stored back only after a clone substitution. Otherwise the stored order
        ' keeps stale entries and lacks new ones until another call changes it.
        If OrderChanged Then
            _Order = New VeltaNoDictionary(CorrectedOrder)
        End If

        Return CorrectedOrder

    End Function

    ''' <summary>
    ''' sets the order, returns an ordered collection or Nothing if an error occured
    ''' </summary>
    ''' <param name="ObjectToMove"></param>
    ''' <param name="ObjectAfter"></param>
    Public Function SetOrder(ByVal ObjectToMove As VeltaNoObject, ByVal ObjectAfter As VeltaNoObject, Optional RefreshUI As Boolean = True) As VeltaNoDictionary
        'Create a snapshot of the sage for undo
        MakeObjectSnapShot()

        'ensure that all children of parent have a position (object added kater to a full viewer view do not have a position
        EnsureAllObjectsHaveAPosition()

        'for sequence, do the change instantly => don't ask for save etc
        Dim EditableSequence = CType(GetEditableObject(ContextObject.ConfigurationTools), VeltaNoSequence)
        ' When the editable sequence is another object, the move is made there, and RefreshUI
        ' falls back to its default of True.
        Dim UpdatedOrder As VeltaNoDictionary

        'some parents just return the object in which case we still have a reference to this object instead of the correct object
        If Not EditableSequence Is Me Then
            'parent is not the viewer but another object type such as catalogue or environment
            UpdatedOrder = EditableSequence.SetOrder(ObjectToMove, ObjectAfter)
        Else

            'save for undo
            SaveObjectForUndo(False)

            Dim PositionOfObjectToMove As Integer

            ' IndexOf returns -1 for an object not yet in the order. It is appended with an
            ' empty key and found again at the last index.
            PositionOfObjectToMove = _Order.List.IndexOf(ObjectToMove)
            If PositionOfObjectToMove = -1 Then
                'position was not found, like for the add object routine in drill viewer
                _Order.Add(ObjectToMove, "")
                PositionOfObjectToMove = _Order.List.IndexOf(ObjectToMove)
            End If

            'move the object
            Dim PositionOfObjectAfter As Integer = -1

            ' With no ObjectAfter the target stays -1 and the object goes to the end. If it is
            ' already last, a new dictionary is returned unchanged, after the snapshot and
            ' undo save above have run.
            If ObjectAfter Is Nothing Then
                'look for the last postion, and detect no changes
                If PositionOfObjectToMove = _Order.Count - 1 Then Return New VeltaNoDictionary(_Order)
            Else
                ' An ObjectAfter missing from the order also gives -1, the same value as the
                ' no-ObjectAfter case.
                PositionOfObjectAfter = _Order.List.IndexOf(ObjectAfter)
            End If

            'move the object
            _Order.Move(PositionOfObjectToMove, PositionOfObjectAfter)

            ' Callers get a new dictionary instance, not _Order itself.
            UpdatedOrder = New VeltaNoDictionary(_Order)

            If RefreshUI Then

            End If

        End If

        Return UpdatedOrder
    End Function

    ''' <summary>
    ''' The OrderedChildren argument is changed in place: current entries it lacks are added to
    ''' its end before it becomes the new order. Always returns True.
    ''' </summary>
    Public Overrides Function SetChildrenOrder(OrderedChildren As VeltaNoDictionary) As Boolean
        'create a snapshot of the object for undo
        MakeObjectSnapShot()


        For Each ExistingObject As VeltaNoBaseObject In _Order.List
            Dim ExistingVeltaNoObject = TryCast(ExistingObject, VeltaNoObject)
            ' Entries that are not VeltaNoObject are neither checked nor re-added, so they are
            ' lost from the new order unless OrderedChildren already has them.
            If ExistingVeltaNoObject Is Nothing Then Continue For
            If OrderedChildren.ContainsKey(ExistingVeltaNoObject.ID) Then Continue For
            'Order children has missed an object.  
            '   Add object at the end 
            OrderedChildren.Add(ExistingVeltaNoObject, "")
        Next

        'Set the new order
        _Order = New VeltaNoDictionary(OrderedChildren)
        ' As after MoveChild, the owner's cached children follow the new order.
        Parent.ResetCashedValues(True)

        Return True
    End Function

    ''' <summary>
    ''' Children of Parent that are missing from _Order are appended at the end, matched by ID.
    ''' Every child must be a VeltaNoObject, or the For Each conversion throws.
    ''' </summary>
    Private Sub EnsureAllObjectsHaveAPosition()
        For Each NewChild As VeltaNoObject In Parent.Children.List
            If Not _Order.ContainsKey(NewChild.ID) Then _Order.Add(NewChild, "")
        Next
    End Sub

    ''' <summary>
    ''' read all relevant values from source object
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <returns></returns>
    Public Overrides Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        ' The order itself is not copied here. It is resolved later in
        ' ProcessReferencesAfterReadBasicValues.
        Dim r As Boolean
        'Call the base method for all classe inherited from VeltaNoObject
        r = MyBase.ReadBasicValuesFromObject(SourceObject)
        ' If the base read fails, Type is not copied.
        If r = False Then Return False

        'now read local vvalues
        With CType(SourceObject, VeltaNoSequence)
            _Type = ._Type
        End With
        Return r
    End Function


    ''' <summary>
    ''' processes all references to other VeltaNoObjects (except Parent) after reading basic values 
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <param name="CopiedSourceObject"></param>
    ''' <param name="CopiedObjectsCollection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary, ByVal SourceObject As VeltaNoBaseObject, ByVal CopiedSourceObject As VeltaNoObject, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, ByVal ExternalObjectsCollection As VeltaNoDictionary, ByVal WithOptions As Boolean) As Boolean
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then Return False
        With CType(SourceObject, VeltaNoSequence)
            ' Resolved sources rebuild the order as objects from the copied and external
            ' collections. Otherwise only the raw ID list is taken, to be resolved in
            ' ProcessReferencesAfterLoad.
            If _LoadResolved Or Not SourceObject.ContextObject Is Nothing Then
                _Order = LoadVeltaNoDictionaryFromCopiedObjects(._Order, CopiedObjectsCollection, ExternalObjectsCollection)
            Else
                _OrderList = ._OrderList
            End If
        End With

        Return True
    End Function


#Region "Save Load Stream"
    'Save sequence
    ''' <summary>
    ''' Save the values in binary Writer
    ''' </summary>
    ''' <param name="Writer">binaryWriter</param>
    ''' <returns>true if successful</returns>
    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        'call VeltaNoVObject to store type, ID, label, length, color etc...
        Dim r As Boolean = MyBase.SaveToFile(Writer)
        'Save object references before values
        If _LoadResolved Or Not ContextObject Is Nothing Then
            ' The order is written before the type. LoadFromStream reads an ID list and then
            ' an Int32, so this sequence must match it. The same condition picks the
            ' dictionary or the raw ID list.
            SaveVeltaNoDictionaryToFile(_Order, Writer)
        Else
            SaveObjectIDListToFile(_OrderList, Writer)
        End If
        'save items values
        Writer.Write(CInt(_Type))

        ' The order and type are written even when the base save returned False.
        Return r
    End Function

    Public Overrides Function LoadFromStream(FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        ' The read order mirrors SaveToFile: base values, ID list, then type. The order stays
        ' as IDs until ProcessReferencesAfterLoad.
        Dim ObjectLoadStatus As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        'Load list of object IDs
        _OrderList = LoadObjectIDS(Reader, CurrentInstanceID)

        'Load values
        _Type = Reader.ReadInt32()

        Return ObjectLoadStatus
    End Function

    Public Overrides Function ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects As VeltaNoDictionary, ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False

        _Order = LoadVeltaNoDictionaryFromListOfIDs(_OrderList, LoadedVeltaNoBaseObjects)
        ' The raw ID list is released once it has been turned into objects.
        _OrderList = Nothing
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Two items are appended after the base values: order, then type. ReadObjectSnapShot reads
    ''' them in the same order, so both must change together. Save/copy snapshots hold IDs and
    ''' the type as a string. Undo snapshots hold a dictionary and the enum value, and an empty
    ''' dictionary when _Order is Nothing.
    ''' </summary>
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot

        'Create a VeltaNoSnapShot for base object
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        'add sequence values
        'add the ID of the order object list

        If ForSaveOrCopy Then
            Dim OrderIDs As List(Of String) = ConvertVeltaNoDictionaryToListOfIDs(_Order)
            ObjectSnapShot.Add(OrderIDs)
            'Add the sequence type
            ObjectSnapShot.Add(CInt(_Type).ToString)

        Else
            'add the object reference
            If Not _Order Is Nothing Then ObjectSnapShot.Add(New VeltaNoDictionary(_Order)) Else ObjectSnapShot.Add(New VeltaNoDictionary)
            'add the sequence type
            ObjectSnapShot.Add(_Type)
        End If

        'Return the completed snapshot
        Return ObjectSnapShot
    End Function


    Public Overrides Function ReadObjectSnapShot(ObjectSnapShot As VeltaNoSnapShot, VeltaNoMagic As Boolean, Optional ForLoadOrCopy As Boolean = False, Optional LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        'Call base method
        Dim BaseSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)

        ' ForLoadOrCopy must match the ForSaveOrCopy flag used when the snapshot was made,
        ' since the item types differ.
        If ForLoadOrCopy Then
            'Read the list of object ids from the snapshot
            _Order = ConvertListOfGuidsInVeltaNoDictionary(CType(ObjectSnapShot.ReadItem, List(Of String)), LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            'Read sequence type
            Dim SequenceType = ObjectSnapShot.ReadItem
            ' In this branch the type was stored as a string, and CInt parses it back.
            _Type = CInt(SequenceType)

        Else
            'Read the sequence VeltaNoDictionary and type
            Dim DirectOrder = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)
            _Order = DirectOrder
            _Type = CInt(ObjectSnapShot.ReadItem)

            ' For property definitions, each owning class is queued for a UI update.
            ' Exceptions are swallowed, so the undo read still completes. Classes queued
            ' before the failure stay queued.
            If _Type = Types.PropertyDefinitions Then
                Try
                    'The sequence deals with Property Definitions.  Then the classes that own the properties 
                    '   should be updated in the class treeview.
                    For Each Child As VeltaNoPropertyDefinition In _Order.List
                        If Child.ParentClass IsNot Nothing Then Session.ClassesToUpdateInUI.Add(Child.ParentClass, "")
                    Next

                Catch ex As Exception
                    'handel with the exceptions due to the data or class not found yet
                End Try
            End If
        End If

        Return BaseSnapShot
    End Function

End Class


''' <summary>
''' A list of copied objects that also gathers the ObjectIDs of sub-objects flagged FromExtRef.
''' </summary>
Public Class VeltaNoCopiedObjectsList
    Inherits List(Of VeltaNoObject)

    Private _InnerHashSetOfExternallyReferencedObjectIDs As HashSet(Of String)

    Sub New()
        _InnerHashSetOfExternallyReferencedObjectIDs = New HashSet(Of String)
    End Sub

    ''' <summary>
    ''' Overloads only hides List.Add. Adding through a List(Of VeltaNoObject) reference,
    ''' AddRange or Insert skips the ID gathering. Removing an item keeps its IDs.
    ''' </summary>
    Public Overloads Sub Add(ByVal Item As VeltaNoObject)
        MyBase.Add(Item)
        Dim ChildrenObjectCollection As VeltaNoDictionary = Item.GetSubObjectsCollection(Item)
        For Each SubObject In ChildrenObjectCollection.List
            If SubObject.FromExtRef Then
                If Not _InnerHashSetOfExternallyReferencedObjectIDs.Contains(SubObject.ObjectID) Then _InnerHashSetOfExternallyReferencedObjectIDs.Add(SubObject.ObjectID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The list and the gathered IDs are cleared together, so no IDs survive from an earlier
    ''' copy.
    ''' </summary>
    Public Overloads Sub Clear()
        MyBase.Clear()
        _InnerHashSetOfExternallyReferencedObjectIDs.Clear()
    End Sub

    ''' <summary>
    ''' Adds the gathered IDs into the caller's set, changing that set. IDs it already holds are
    ''' skipped.
    ''' </summary>
    Public Sub UpdateExternallyReferencedObjectIDs(RootObjectExternallyreferencedObjectIds As HashSet(Of String))
        For Each ExternallyreferencedObjectID As String In _InnerHashSetOfExternallyReferencedObjectIDs
            If RootObjectExternallyreferencedObjectIds.Contains(ExternallyreferencedObjectID) Then Continue For
            RootObjectExternallyreferencedObjectIds.Add(ExternallyreferencedObjectID)
        Next
    End Sub

End Class
