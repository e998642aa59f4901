Imports ElviNo.VeltaNoIO

<Serializable()>
Partial Public MustInherit Class VeltaNoBaseObject

#Region "Private property"
    ''' <summary>
    ''' Counting snapshot items from zero, MakeObjectSnapShot puts the type name or the object
    ''' itself at 0, the object ID at 1 and the instance ID at 2, which these two constants address.
    ''' </summary>
    <NonSerialized()>
    Public Const cstObjectIDSnapShotIndex = 1
    <NonSerialized()>
    Public Const cstInstanceIDSnapShotIndex = 2
    ''' <summary>
    ''' Every ID made by GenerateSubID ends with this character, so IDs join into paths such as
    ''' "I1/O1/" and can be split on it again.
    ''' </summary>
    <NonSerialized()>
    Public Const cstInstanceIDSeparator = "/"c
    Protected _SessionEvaluated As Boolean = False
    ''' <summary>
    ''' Once True, IsValid returns False and also marks the object deleted; it is set here only by
    ''' loading, snapshot reading or copying basic values.
    ''' </summary>
    Protected _CreationError As Boolean = False
    ''' <summary>
    ''' Identity within the instance; ID prepends InstanceID to it, and the constructor,
    ''' UpdateFilePath, ResetObjectID, magic cloning and cloning with new IDs replace it with a
    ''' fresh GenerateSubID value.
    ''' </summary>
    Protected _ObjectID As String
    ''' <summary>
    ''' Survives a magic clone: ReadObjectSnapShot keeps the stored common ID while replacing the
    ''' object ID, so a magic clone shares this value with its source.
    ''' </summary>
    Protected _CommonID As String
    ''' <summary>
    ''' Empty for objects outside any instance; otherwise it prefixes both ID and CommonID, and
    ''' together with FilePath it decides IsSubInstance and IsRootInstance.
    ''' </summary>
    Protected _InstanceID As String = ""
    Protected _ReadOnly As Boolean
    Protected _IsSystem As Boolean = False
    Protected _IsDeleted As Boolean
    Protected _IsRemoved As Boolean
    ''' <summary>
    ''' Cached standard validity; in this class it is only ever lowered to False (creation error, a
    ''' better clone sibling, an initial-creation snapshot), never raised.
    ''' </summary>
    Protected _StandardIsValid As Boolean = False
    ''' <summary>
    ''' Set by IsValid only on the plain standard path (neither FullConf nor WithoutOverload) and
    ''' cleared by ClearConfigurationFlags so the next check counts as uncomputed.
    ''' </summary>
    Protected _StandardValidationCalculated As Boolean = False
    Protected _FullConfIsValid As Boolean = False
    Protected _FullConfValidationCalculated As Boolean = False
    ''' <summary>
    ''' Clone links; AddToSibblingFamily and RemoveFromCloneFamily keep them in both directions, and
    ''' GetClonedFamily follows them transitively, so a family can be larger than this dictionary.
    ''' </summary>
    Private _ClonedSiblings As New VeltaNoDictionary
    Protected _FilePath As String = ""
    <NonSerialized()>
    Protected _ObjectHasChanged As Boolean
    ''' <summary>
    ''' False between LoadFromStream and ProcessReferencesAfterLoad, while references exist only as
    ''' ID strings; SaveToFile, ProcessReferencesAfterLoad and FromExtRef branch on it, and
    ''' assigning a non-blank FilePath turns it on.
    ''' </summary>
    Protected _LoadResolved As Boolean = False
    <NonSerialized()>
    Private Shared _MissingSiblings As Dictionary(Of String, VeltaNoDictionary)
    ''' <summary>
    ''' A fresh GUID for each in-memory instance, blank instances included; SaveToFile never writes
    ''' it. It ties undo snapshots to this object and keys the sets that stop repeated resets from
    ''' visiting an object twice.
    ''' </summary>
    Private _ObjectUndoID As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' This list and the two below hold raw "ID|key" strings, already prefixed with the loading
    ''' instance ID, from LoadFromStream until ProcessReferencesAfterLoad resolves them and sets
    ''' them to Nothing.
    ''' </summary>
    Private _LoadedValidFromRevisionIDList As List(Of String)
    Private _LoadedValidUntilRevisionIDList As List(Of String)
    Private _LoadedClonedSibblingsIDList As List(Of String)
    ''' <summary>
    ''' Context ID awaiting resolution; after loading it is at least the loading instance ID, even
    ''' when the file held an empty string.
    ''' </summary>
    Private _ContextObjectID As String
    ''' <summary>
    ''' Revisions from which the object is valid; AssignToCurrentRev keys its single entry by the
    ''' configuration tools' ObjectID, and WasBornEarlierThanCurrentRevision checks every entry.
    ''' </summary>
    Protected _ValidFromRevision As New VeltaNoDictionary
    ''' <summary>
    ''' Revisions at which the object stops being valid; HasDiedBeforeCurrentRev treats reaching any
    ''' one of them as dead.
    ''' </summary>
    Protected _ValidUntilRevisions As New VeltaNoDictionary
    ''' <summary>
    ''' Option sets the object is valid for; the carrier below holds the sets it is excluded from.
    ''' ReadObjectSnapShot rebuilds both, and SaveToFile writes them between the revision lists and
    ''' the siblings.
    ''' </summary>
    Protected _ValidForOptions As New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForValidOptions)
    Protected _InvalidForOptions As New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForInvalidOptions)
#End Region

#Region "Read only MustOverride Property"
    Public MustOverride ReadOnly Property ObjectHasChanged As Boolean
    Public MustOverride ReadOnly Property IsCorrupted() As Boolean
#End Region

#Region "MustOverride Method"
    Public MustOverride Sub ResetValidationStatus(Optional ByRef ObjectsWithCashedResetSoFar As HashSet(Of String) = Nothing, Optional ByRef ObjectsWithValidationStatusResetSoFar As HashSet(Of String) = Nothing)
    ''' <summary>
    ''' Tie-breaker used by IsValid when two valid clone siblings have contexts at the same
    ''' hierarchical depth; True means this object wins over ClonedObject.
    ''' </summary>
    Public MustOverride Function Supersedes(ClonedObject As VeltaNoBaseObject) As Boolean
    ''' <summary>
    ''' Consulted by ProcessReferencesAfterReadBasicValues to decide whether a copied object can be
    ''' attached to the destination root.
    ''' </summary>
    Public MustOverride Function WillObjectShareSameParentSystemAfterCopy(NewParentObject As VeltaNoBaseObject) As Boolean
#End Region

#Region "New"
    ''' <summary>
    ''' Used through reflection by GetBlankVeltaNoObject and cloning: field initializers still run,
    ''' so the object gets empty collections, an empty instance ID and its own undo ID, but no
    ''' object ID, no common ID and no undo snapshot, which loading or snapshot reading must supply.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    End Sub

    ''' <summary>
    ''' A blank or whitespace ObjectID gets a generated one, the common ID is always new, and the
    ''' closing snapshot is flagged as initial creation, so restoring it through ReadObjectSnapShot
    ''' marks the object deleted and invalid.
    ''' </summary>
    Public Sub New(Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional ObjectID As String = "")
        If ObjectID.Trim = "" Then
            _ObjectID = GenerateSubID()
        Else
            _ObjectID = ObjectID
        End If
        _CommonID = GenerateSubID()
        _ReadOnly = [ReadOnly]
        _IsSystem = IsSystem
        SaveObjectForUndo(True)
    End Sub
#End Region

#Region "Read Only Properties"
    ''' <summary>
    ''' The global session, whichever object is asked; SaveObjectForUndo returns early when it is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Session As VeltaNoSession
        Get
            Return VeltaNoGlobalStuff.Session
        End Get
    End Property

    Public ReadOnly Property CreationError As Boolean
        Get
            Return _CreationError
        End Get
    End Property
    Public ReadOnly Property ObjectID As String
        Get
            Return _ObjectID
        End Get
    End Property

    ''' <summary>
    ''' The root's ObjectID prepended to ID: root "R/", instance "I/" and object "O/" give "R/I/O/".
    ''' Without a root it equals ID.
    ''' </summary>
    Public ReadOnly Property GlobalID As String
        Get
            If RootObject IsNot Nothing Then Return RootObject.ObjectID & ID Else Return ID
        End Get
    End Property

    ''' <summary>
    ''' InstanceID followed by ObjectID, for example "I1/" and "O1/" give "I1/O1/"; with no instance
    ''' it is just the object ID. Load lookups and GetClonedFamily key objects by this value.
    ''' </summary>
    Public Overridable ReadOnly Property ID As String
        Get
            Return InstanceID & _ObjectID
        End Get
    End Property

    ''' <summary>
    ''' Built the same way as ID, so the same common ID inside different instances still yields
    ''' distinct values.
    ''' </summary>
    Public ReadOnly Property CommonID As String
        Get
            Return InstanceID & _CommonID
        End Get
    End Property
    ''' <summary>
    ''' if ObjectID then it is the instance. Sub objects can not be instances.
    ''' </summary>
    ''' 
    Public ReadOnly Property InstanceID As String
        Get
            Return _InstanceID
        End Get
    End Property
    ''' <summary>
    ''' Work object and Configuration tool making the difference between read only and editing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property [ReadOnly] As Boolean
        Get
            ' A read-only parent makes this object read-only whatever its own flag says; because
            ' the parent's property applies the same rule, any read-only ancestor does too.
            If Parent(False) IsNot Nothing Then
                If Parent(False).ReadOnly Then
                    Return True
                End If
            End If
            Return _ReadOnly
        End Get
        Set(value As Boolean)
            ' Only the own flag is stored, so setting False cannot override a read-only ancestor.
            _ReadOnly = value
        End Set
    End Property
    ''' <summary>
    ''' Root object and Standard system holder making the difference between system object of user objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsSystem As Boolean
        Get
            Return _IsSystem
        End Get
        Set(value As Boolean)
            _IsSystem = value
        End Set
    End Property
    ''' <summary>
    ''' Objects which have been removed, will be set as unselectable and deleteable
    ''' </summary>
    ''' <remarks>Can be more automatic if attached to existing configuration object</remarks>
    Public Property IsDeleted As Boolean
        Get
            Return _IsDeleted
        End Get
        Set(value As Boolean)
            _IsDeleted = value
        End Set
    End Property

    ''' <summary>
    ''' Set instead of IsDeleted when the object is retired because a clone was made for an external
    ''' reference (see RemoveFromCurrentOptions); HasValidRemovedClone and
    ''' GetFirstValidClonedSibbling look at it.
    ''' </summary>
    Public Property IsRemoved As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(value As Boolean)
            _IsRemoved = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from the cached _StandardIsValid and can only lower it. Unless WithoutOverload is
    ''' set, a valid object in a clone family of two or more stays valid only if no other valid
    ''' member is better placed. Siblings are asked with WithoutOverload True, so they skip this
    ''' comparison and the mutual calls cannot recurse without end.
    ''' </summary>
    Public Overridable ReadOnly Property IsValid(Optional FullConf As Boolean = False, Optional WithoutOverload As Boolean = False) As Boolean
        Get
            ' A creation error always gives invalid and deleted, and the result counts as
            ' calculated.
            If _CreationError Then
                _StandardIsValid = False
                IsDeleted = True
                _StandardValidationCalculated = True
                Return _StandardIsValid
            End If

            If _StandardIsValid And WithoutOverload = False Then
                Dim CurrentValidObject As VeltaNoBaseObject = Me
                Dim ClonedFamily = GetClonedFamily()
                ' A one-member family has nothing to compete with, so Me keeps its value.
                If ClonedFamily.Count > 1 Then
                    ' Without a context, Me loses to any family of two or more: CurrentValidObject
                    ' becomes Nothing below.
                    If ContextObject IsNot Nothing Then
                        For Each SkyItem In ClonedFamily
                            If SkyItem.Value Is Me Then Continue For
                            If SkyItem.Value.IsValid(FullConf, True) Then
                                Select Case True
                                    ' Siblings without a context never replace the current choice,
                                    ' so CurrentValidObject always has a context whose depth can
                                    ' be read.
                                    Case SkyItem.Value.ContextObject Is Nothing 'Item value is the good one
                                        Continue For
                                    ' A shallower context wins. Example: Me at depth 2 and a valid
                                    ' sibling at depth 1 make the sibling current, and Me becomes
                                    ' invalid.
                                    Case SkyItem.Value.ContextObject.HierarchicalDepth < CurrentValidObject.ContextObject.HierarchicalDepth 'Has to be more superior level
                                        CurrentValidObject = SkyItem.Value
                                    ' At equal depth Supersedes decides; depth is compared with
                                    ' whichever object is current so far, so later siblings
                                    ' compete against earlier winners.
                                    Case SkyItem.Value.ContextObject.HierarchicalDepth = CurrentValidObject.ContextObject.HierarchicalDepth 'CurrentValidObject WithContext as well
                                        If SkyItem.Value.Supersedes(CurrentValidObject) Then
                                            CurrentValidObject = SkyItem.Value
                                        End If
                                End Select
                            End If
                        Next
                    Else
                        CurrentValidObject = Nothing
                    End If
                End If
                ' The cached flag is overwritten, so later calls return False without comparing
                ' the family again.
                If CurrentValidObject IsNot Me Then _StandardIsValid = False
            End If
            ' FullConf checks and sibling-comparison calls do not mark the standard result as
            ' calculated.
            If WithoutOverload = False And FullConf = False Then
                _StandardValidationCalculated = True
            End If
            Return _StandardIsValid
        End Get
    End Property

    Public ReadOnly Property ClonedSiblings As VeltaNoDictionary
        Get
            Return _ClonedSiblings
        End Get
    End Property
    ''' <summary>
    ''' For complex object this gives the physical file path of the root object, and for the root object it gives the file path in which it was saved.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property FilePath As String
        Get
            Return _FilePath
        End Get
        Set(value As String)
            ' Blank input clears the path without touching _LoadResolved; a Nothing value fails on
            ' Trim.
            If value.Trim = "" = True Then
                _FilePath = ""
            Else
                ' With an environment available the stored path is relative to it, so later
                ' comparisons against FilePath see the relative form.
                If Environment(True) IsNot Nothing Then
                    _FilePath = Environment(True).GetRelativePath(value)
                Else
                    _FilePath = value
                End If

                _LoadResolved = True
            End If
        End Set
    End Property

    Private _ContextObject As VeltaNoObject
    Public ReadOnly Property ContextObject As VeltaNoObject
        Get
            Return _ContextObject
        End Get
    End Property


    ''' <summary>
    ''' Instance without file path; "I1/" with "" is a sub-instance, and with a path it is a root
    ''' instance instead (next property). Both are False for an empty instance ID.
    ''' </summary>
    Public ReadOnly Property IsSubInstance As Boolean
        Get
            If FilePath.Trim = "" And InstanceID <> "" Then Return True Else Return False
        End Get
    End Property

    Public ReadOnly Property IsRootInstance As Boolean
        Get
            If FilePath.Trim <> "" And InstanceID <> "" Then Return True Else Return False
        End Get
    End Property
    ''' <summary>
    ''' Instance and IsRootInstance are false for: children
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsTopMostInstance As Boolean
        Get
            ' True only when the instance ID is one segment: IDs end with the separator, so "A/" is
            ' topmost and "A/B/" is nested.
            If IsRootInstance And InstanceID.TrimEnd(cstInstanceIDSeparator).Contains(cstInstanceIDSeparator) = False Then Return True Else Return False
        End Get
    End Property

    'the changed value must resets after being consumed
    Public Overridable Sub ResetObjectHasChanged()
        _ObjectHasChanged = False
    End Sub

    ''' <summary>
    ''' True only for resolved objects whose context is not their root object; unresolved objects
    ''' always report False.
    ''' </summary>
    Public ReadOnly Property FromExtRef As Boolean
        Get
            If LoadResolved Then
                If ContextObject IsNot RootObject Then Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Classes like hole which can not exist without a surface will be cloned until end
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsObjectClonable As Boolean
        Get
            ' Clonability depends only on having a root object.
            If RootObject Is Nothing Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property NumberOfRevisionsValidFrom As Integer
        Get
            Return _ValidFromRevision.Count
        End Get
    End Property

    ''' <summary>
    ''' Overridable hook that in this class only marks the object deleted.
    ''' </summary>
    Public Overridable Sub DeleteFromLoad()
        IsDeleted = True
    End Sub

    ''' <summary>
    ''' Case order matters: no siblings, or a context other than the root, gives False; otherwise
    ''' True only when the candidate's context differs from this one's.
    ''' </summary>
    Public ReadOnly Property IsClonedBecauseExtRefObject(PotentiallyClonedObject As VeltaNoBaseObject) As Boolean
        Get
            Select Case True
                Case ClonedSiblings.Count = 0
                    Return False
                Case ContextObject IsNot RootObject
                    Return False
                Case ContextObject IsNot PotentiallyClonedObject.ContextObject
                    Return True
            End Select
            Return False
        End Get
    End Property
    Public Overridable Property LoadResolved As Boolean
        Get
            Return _LoadResolved
        End Get
        Set(value As Boolean)
            _LoadResolved = value
        End Set
    End Property
    ''' <summary>
    ''' Must be assigned a dictionary before loading; LoadSibblingsFromListOfIDs adds to it without
    ''' creating it.
    ''' </summary>
    Public Shared Property MissingSiblings As Dictionary(Of String, VeltaNoDictionary)
        Get
            Return _MissingSiblings
        End Get
        Set(value As Dictionary(Of String, VeltaNoDictionary))
            _MissingSiblings = value
        End Set
    End Property
    Public ReadOnly Property ObjectUndoID As String
        Get
            Return _ObjectUndoID
        End Get
    End Property
    ''' <summary>
    ''' Scans the whole transitive clone family, not only direct siblings, and calls IsValid on each
    ''' other member, which can lower their cached flags.
    ''' </summary>
    Public ReadOnly Property HasValidRemovedClone() As Boolean
        Get
            For Each SkyObject In GetClonedFamily.Values
                If SkyObject IsNot Me Then
                    If SkyObject.IsValid AndAlso SkyObject.IsRemoved Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Writes fields in exactly the order LoadFromStream reads them, after the type name that
    ''' GetPresetObjectFromStream reads first. Nothing strings become empty through concatenation.
    ''' Returns False only when the runtime type has no full name.
    ''' </summary>
    Public Overridable Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim TypeName As String = Me.GetType.FullName
        If TypeName Is Nothing Then Return False
        Writer.Write(TypeName)
        Writer.Write(_ObjectID & "")
        Writer.Write(_InstanceID & "")
        Writer.Write(_CommonID & "")
        Writer.Write(_CreationError)
        Writer.Write([_ReadOnly])
        Writer.Write(_IsSystem)
        Writer.Write(_IsDeleted)
        Writer.Write(_IsRemoved)
        Writer.Write(_FilePath & "")
        ' A resolved or context-bearing object writes live references as "ID|key" lines; an object
        ' still holding unresolved load data writes its pending ID lists back unchanged, so saving
        ' before resolution keeps the references.
        If _LoadResolved Or _ContextObject IsNot Nothing Then
            If _ContextObject Is Nothing = False Then
                Writer.Write(_ContextObject.ID & "")
            Else
                Writer.Write("")
            End If
            SaveVeltaNoDictionaryToFile(_ValidFromRevision, Writer)
            SaveVeltaNoDictionaryToFile(_ValidUntilRevisions, Writer)
            ' Having written live references, the object counts as resolved, so later saves take
            ' this branch again.
            _LoadResolved = True
        Else
            Writer.Write(_ContextObjectID & "")
            SaveObjectIDListToFile(_LoadedValidFromRevisionIDList, Writer)
            SaveObjectIDListToFile(_LoadedValidUntilRevisionIDList, Writer)
        End If
        ' Option carriers go between the revision lists and the siblings; LoadFromStream reads
        ' them at the same point.
        _ValidForOptions.SaveToFile(Writer)
        _InvalidForOptions.SaveToFile(Writer)
        If _LoadResolved Or _ContextObject IsNot Nothing Then
            SaveVeltaNoDictionaryToFile(_ClonedSiblings, Writer)
        Else
            SaveObjectIDListToFile(_LoadedClonedSibblingsIDList, Writer)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes a count, then for each object its ID, "|" and the key paired with the same object in
    ''' the dictionary's clone, the form LoadVeltaNoDictionaryFromListOfIDs splits on "|".
    ''' </summary>
    Protected Sub SaveVeltaNoDictionaryToFile(ByVal SourceDictionary As VeltaNoDictionary, ByRef Writer As System.IO.BinaryWriter)
        Writer.Write(SourceDictionary.Count)
        Dim ObjectList = SourceDictionary.GetCloneDictionary()
        For Each SkyObject In SourceDictionary.List
            Writer.Write(SkyObject.ID & "|" & ObjectList.Where(Function(x) x.Value Is SkyObject).FirstOrDefault.Key)
        Next
    End Sub
    Protected Sub SaveObjectIDListToFile(ByVal SourceObjectIDList As List(Of String), ByRef Writer As System.IO.BinaryWriter)
        ' A Nothing list is written as a count of zero, so the reader still finds the Int32 it
        ' expects.
        If SourceObjectIDList Is Nothing Then SourceObjectIDList = New List(Of String)
        If Writer Is Nothing Then Return
        Writer.Write(SourceObjectIDList.Count)
        For Each Item In SourceObjectIDList
            Writer.Write(Item)
        Next
    End Sub

    ''' <summary>
    ''' Reads fields in SaveToFile order and leaves references as strings for
    ''' ProcessReferencesAfterLoad. Every loaded ID is prefixed with CurrentInstanceID, so objects
    ''' read inside an instance carry the instance path. Returns IsStandardSubObject in this class.
    ''' </summary>
    Public Overridable Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader _
                                                   , ByVal CurrentInstanceID As String) As VeltaNoLoadedObjectStatuses
        Dim Status As VeltaNoLoadedObjectStatuses = VeltaNoIO.VeltaNoLoadedObjectStatuses.IsStandardSubObject
        _ObjectID = Reader.ReadString
        Dim LocalInstanceID = Reader.ReadString
        ' Example: current instance "A/" and stored "B/" give "A/B/".
        _InstanceID = AppendIDs(CurrentInstanceID, LocalInstanceID)
        _CommonID = Reader.ReadString
        _CreationError = Reader.ReadBoolean
        _ReadOnly = Reader.ReadBoolean
        _IsSystem = Reader.ReadBoolean
        _IsDeleted = Reader.ReadBoolean
        ' Files older than version 2 have no IsRemoved field; the flag then keeps its default.
        If FileVersion >= 2 Then
            _IsRemoved = Reader.ReadBoolean
        End If
        _FilePath = Reader.ReadString
        ' An empty stored context ID becomes just the instance prefix; when no loaded object has
        ' that ID, ProcessReferencesAfterLoad falls back to the parent's root.
        _ContextObjectID = AppendIDs(CurrentInstanceID, Reader.ReadString)
        _LoadedValidFromRevisionIDList = LoadObjectIDS(Reader, CurrentInstanceID)
        _LoadedValidUntilRevisionIDList = LoadObjectIDS(Reader, CurrentInstanceID)
        _ValidForOptions.LoadFromStream(Reader)
        _InvalidForOptions.LoadFromStream(Reader)
        ' Read last, matching the position SaveToFile writes the siblings in.
        _LoadedClonedSibblingsIDList = LoadObjectIDS(Reader, CurrentInstanceID)
        Return Status
    End Function
    ''' <summary>
    ''' Plain concatenation; IDs already end with the separator, so none is inserted.
    ''' </summary>
    Public Shared Function AppendIDs(ByVal CurrentID As String, ByVal LocalInstanceID As String) As String
        Return CurrentID & LocalInstanceID
    End Function

    ''' <summary>
    ''' Reads an Int32 count followed by that many strings, prefixing each; a count of zero or less
    ''' yields an empty list.
    ''' </summary>
    Protected Function LoadObjectIDS(ByVal Reader As System.IO.BinaryReader, Optional ByVal CurrentInstanceID As String = "") As List(Of String)
        Dim ObjectIDsList As New List(Of String)
        Dim Max As Integer = Reader.ReadInt32
        For i As Integer = 0 To Max - 1
            ObjectIDsList.Add(AppendIDs(CurrentInstanceID, Reader.ReadString))
        Next
        Return ObjectIDsList
    End Function
    ''' <summary>
    ''' Resolves "ID|key" strings against the loaded objects, keeping the key; IDs not loaded are
    ''' dropped. Every entry must contain "|", otherwise reading IDAndDate(1) throws.
    ''' </summary>
    Protected Function LoadVeltaNoDictionaryFromListOfIDs(ByRef ListOfIDs As List(Of String),
                                                                      ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary) As VeltaNoDictionary
        Dim CurrentVeltaNoDictionary As New VeltaNoDictionary
        For i As Integer = 0 To ListOfIDs.Count - 1
            Dim CurrentObjectIDAndDate = ListOfIDs(i)
            Dim IDAndDate = CurrentObjectIDAndDate.Split("|")
            Dim CurrentObjectID = IDAndDate(0)
            Dim CurrentObjectDate = IDAndDate(1)
            If LoadedVeltaNoBaseObjects.ContainsKey(CurrentObjectID) Then
                Dim CurrentLoadedObject = LoadedVeltaNoBaseObjects.Item(CurrentObjectID, -1)
                CurrentVeltaNoDictionary.Add(CurrentLoadedObject, CurrentObjectDate)
            End If
        Next
        Return CurrentVeltaNoDictionary
    End Function
    ''' <summary>
    ''' Like LoadVeltaNoDictionaryFromListOfIDs, but it also links each found sibling back to Me,
    ''' and for an ID not yet loaded it adds Me to that ID's list in MissingSiblings so the link can
    ''' be made once that object appears.
    ''' </summary>
    Protected Function LoadSibblingsFromListOfIDs(ByRef ListOfIDs As List(Of String),
                                                                      ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary) As VeltaNoDictionary
        Dim CurrentVeltaNoDictionary As New VeltaNoDictionary
        For i As Integer = 0 To ListOfIDs.Count - 1
            Dim CurrentObjectIDAndDate = ListOfIDs(i)
            Dim IDAndDate = CurrentObjectIDAndDate.Split("|")
            Dim CurrentObjectID = IDAndDate(0)
            Dim CurrentObjectDate = IDAndDate(1)
            If LoadedVeltaNoBaseObjects.ContainsKey(CurrentObjectID) Then
                Dim CurrentLoadedObject = LoadedVeltaNoBaseObjects.Item(CurrentObjectID, -1)
                CurrentVeltaNoDictionary.Add(CurrentLoadedObject, CurrentObjectDate)
                ' The back link gets an empty key; the forward entry keeps the stored key.
                CurrentLoadedObject.ClonedSiblings.Add(Me, "")
            Else
                If MissingSiblings.ContainsKey(CurrentObjectID) Then
                    Dim Sibblings = MissingSiblings.Item(CurrentObjectID)
                    Sibblings.Add(Me, "")
                Else
                    Dim NewSibbling As New VeltaNoDictionary
                    NewSibbling.Add(Me, "")
                    MissingSiblings.Add(CurrentObjectID, NewSibbling)
                End If
            End If
        Next
        Return CurrentVeltaNoDictionary
    End Function

    ''' <summary>
    ''' Maps references of a cloned source onto the copies: a copied object is replaced by its copy,
    ''' one found by ID in ExtendedObjectsList is taken from there, and anything else is dropped.
    ''' Keys are not carried over; every entry gets an empty key.
    ''' </summary>
    Protected Function LoadVeltaNoDictionaryFromCopiedObjects(ByVal SourceDictionary As VeltaNoDictionary, _
                                                             ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, _
                                                             Optional ByVal ExtendedObjectsList As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Dim CorrespondingVeltaNoDictionary As New VeltaNoDictionary
        For Each LinkedObject As VeltaNoBaseObject In SourceDictionary.List
            If CopiedObjectsCollection.ContainsKeyAsObject(LinkedObject) Then
                Dim CorrespondingObject As VeltaNoBaseObject = CopiedObjectsCollection.ItemByObject(LinkedObject)
                If CorrespondingObject IsNot Nothing Then
                    CorrespondingVeltaNoDictionary.Add(CorrespondingObject, "")
                End If
            Else
                If ExtendedObjectsList IsNot Nothing Then
                    If ExtendedObjectsList.ContainsKey(LinkedObject.ID) = True Then
                        Dim CorrespondingObject As VeltaNoBaseObject = ExtendedObjectsList.Item(LinkedObject.ID, -1)
                        If CorrespondingObject IsNot Nothing Then
                            CorrespondingVeltaNoDictionary.Add(CorrespondingObject, "")
                        End If
                    End If
                End If
            End If
        Next
        Return CorrespondingVeltaNoDictionary
    End Function
    ''' <summary>
    ''' Creates an instance of the named type from this assembly through the blank-flag constructor,
    ''' ignoring case; Assembly.CreateInstance returns Nothing when no such type exists.
    ''' </summary>
    Public Shared Function GetBlankVeltaNoObject(ByVal TypeName As String) As VeltaNoBaseObject
        Dim BlankCreationFlag As New VeltaNoBlankObjectCreationFlag
        Dim args() As Object = {BlankCreationFlag}
        Dim obj As VeltaNoBaseObject = System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(TypeName, True, _
                                                                                                      System.Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing)
        Return obj
    End Function 'GetVeltaNoObject
    ''' <summary>
    ''' Reads the type name SaveToFile wrote first, creates a blank instance and lets it read the
    ''' rest; the named type must exist in this assembly.
    ''' </summary>
    Public Shared Function GetPresetObjectFromStream(ByVal FileVersion As Integer, _
                                                     ByVal Reader As System.IO.BinaryReader, _
                                                     ByVal InitialInstanceID As String) As VeltaNoBaseObject
        Dim BlankCreationFlag As New VeltaNoBlankObjectCreationFlag
        Dim args() As Object = {BlankCreationFlag}
        Dim ObjectType As String = Reader.ReadString
        ' Streams naming VeltaNoNetBranch are loaded as VeltaNoSingleWire. The comparison ignores
        ' case.
        If ObjectType.ToUpper = "ElviNo.VeltaNoNetBranch".ToUpper Then
            ObjectType = "ElviNo.VeltaNoSingleWire"
        End If
        Dim NewObject As VeltaNoBaseObject = System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(ObjectType, True, _
                                                                                               System.Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing)
        NewObject.LoadFromStream(FileVersion, Reader, InitialInstanceID)
        Return NewObject
    End Function

    ' Hide view to base objects and references things back together
    Public Overridable Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, _
                                                           ByVal ParentObject As VeltaNoObject, _
                                                           Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        ' Second load phase, run once all objects of the file are in LoadedVeltaNoBaseObjects;
        ' objects already resolved or holding a context return False unchanged, so a second call
        ' does nothing.
        If _LoadResolved = True Or _ContextObject IsNot Nothing Then Return False
        ' A context ID matching no loaded object falls back to the parent's root object.
        If LoadedVeltaNoBaseObjects.ContainsKey(_ContextObjectID) = True Then
            _ContextObject = LoadedVeltaNoBaseObjects.Item(_ContextObjectID, -1)
        Else
            _ContextObject = ParentObject.RootObject
        End If
        _ValidFromRevision = LoadVeltaNoDictionaryFromListOfIDs(_LoadedValidFromRevisionIDList, LoadedVeltaNoBaseObjects)
        _ValidUntilRevisions = LoadVeltaNoDictionaryFromListOfIDs(_LoadedValidUntilRevisionIDList, LoadedVeltaNoBaseObjects)
        ' Siblings go through LoadSibblingsFromListOfIDs, which needs MissingSiblings to be
        ' assigned.
        _ClonedSiblings = LoadSibblingsFromListOfIDs(_LoadedClonedSibblingsIDList, LoadedVeltaNoBaseObjects)
        _LoadResolved = True
        ' The pending strings are discarded once resolved; SaveToFile then writes the live
        ' references.
        _ContextObjectID = Nothing
        _LoadedValidFromRevisionIDList = Nothing
        _LoadedValidUntilRevisionIDList = Nothing
        _LoadedClonedSibblingsIDList = Nothing
        Return True
    End Function

    ' Compare With functions
    'Test against online object
    Public Overridable Function CompareWith(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        ' Compares identity fields and flags, then revision entries by position and ID over this
        ' object's own counts; IsRemoved, options, siblings and context are not compared.
        If Not _ObjectID = SourceObject._ObjectID Then Return False
        If Not _InstanceID = SourceObject._InstanceID Then Return False
        If Not _CommonID = SourceObject._CommonID Then Return False
        If Not _CreationError = SourceObject._CreationError Then Return False
        If Not _ReadOnly = SourceObject._ReadOnly Then Return False
        If Not _IsSystem = SourceObject._IsSystem Then Return False
        If Not _IsDeleted = SourceObject._IsDeleted Then Return False
        If Not _FilePath = SourceObject._FilePath Then Return False
        Dim AgeIndex As Integer = 0
        For AgeIndex = 0 To _ValidFromRevision.Count - 1
            If Not _ValidFromRevision.List(AgeIndex).ID = SourceObject._ValidFromRevision.List(AgeIndex).ID Then Return False
        Next
        For AgeIndex = 0 To _ValidUntilRevisions.Count - 1
            If Not _ValidUntilRevisions.List(AgeIndex).ID = SourceObject._ValidUntilRevisions.List(AgeIndex).ID Then Return False
        Next
        Return True
    End Function 'CompareWith
    Public Sub ResetInstanceID(ByVal SourceInstanceID As String)
        ' Removes every occurrence of the source prefix: "A/B/" with "A/" becomes "B/"; nothing
        ' happens when either value is empty.
        If _InstanceID <> "" And SourceInstanceID <> "" Then _InstanceID = _InstanceID.Replace(SourceInstanceID, "")
    End Sub

    ' Undo the view
    Public Overridable Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing _
                                                   , Optional ForSaveOrCopy As Boolean = False, Optional VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ' The passed snapshot is replaced by a new one tied to ObjectUndoID. Items are added in a
        ' fixed order that ReadObjectSnapShot reads back; the save/copy form stores the type name,
        ' "ID|key" strings, the file path and the context ID, while the undo form stores the
        ' object itself, new dictionaries built from the live ones and the live context.
        ObjectSnapShot = New VeltaNoSnapShot(ObjectUndoID)
        If ForSaveOrCopy Then
            ObjectSnapShot.Add(Me.GetType.FullName)
        Else
            ObjectSnapShot.Add(Me)
        End If
        ObjectSnapShot.Add(_ObjectID)
        ObjectSnapShot.Add(_InstanceID)
        ObjectSnapShot.Add(_CommonID)
        ObjectSnapShot.Add(_CreationError)
        ObjectSnapShot.Add([_ReadOnly])
        ObjectSnapShot.Add(_IsSystem)
        ObjectSnapShot.Add(_IsDeleted)
        ObjectSnapShot.Add(_IsRemoved)
        If ForSaveOrCopy Then
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_ValidFromRevision))
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_ValidUntilRevisions))
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_ClonedSiblings))
            ObjectSnapShot.Add(_FilePath)
            ObjectSnapShot.FilePath = _FilePath
            If _ContextObject IsNot Nothing Then
                ObjectSnapShot.Add(_ContextObject.ID)
            Else
                ObjectSnapShot.Add("")
            End If
        Else
            If _ValidFromRevision IsNot Nothing Then
                ObjectSnapShot.Add(New VeltaNoDictionary(_ValidFromRevision))
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary)
            End If
            If _ValidUntilRevisions IsNot Nothing Then
                ObjectSnapShot.Add(New VeltaNoDictionary(_ValidUntilRevisions))
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary)
            End If
            If _ClonedSiblings IsNot Nothing Then
                ObjectSnapShot.Add(New VeltaNoDictionary(_ClonedSiblings))
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary)
            End If
            ObjectSnapShot.Add(_ContextObject)
        End If
        ' New outer lists; the inner configuration lists are the same instances as in the
        ' carriers.
        ObjectSnapShot.Add(New List(Of List(Of String))(_ValidForOptions.Configurations))
        ObjectSnapShot.Add(New List(Of List(Of String))(_InvalidForOptions.Configurations))
        Return ObjectSnapShot
    End Function
    ''' <summary>
    ''' Same "ID|key" form as SaveVeltaNoDictionaryToFile, returned as a list instead of written.
    ''' </summary>
    Protected Function ConvertVeltaNoDictionaryToListOfIDs(ByVal SourceDictionary As VeltaNoDictionary) As List(Of String)
        Dim ListOfIDs As New List(Of String)
        Dim ObjectList = SourceDictionary.GetCloneDictionary()
        For Each SkyObject In SourceDictionary.List
            Dim Line As String = SkyObject.ID & "|" & ObjectList.Where(Function(x) x.Value Is SkyObject).FirstOrDefault.Key
            ListOfIDs.Add(Line)
        Next
        Return ListOfIDs
    End Function
    ''' <summary>
    ''' Reads items in the order MakeObjectSnapShot added them. Outside load or copy it first
    ''' captures the current state and returns it, so the caller receives the state being replaced;
    ''' for load or copy it returns Nothing.
    ''' </summary>
    Public Overridable Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, _
                                                   ByVal VeltaNoMagic As Boolean, _
                                                   Optional ByVal ForLoadOrCopy As Boolean = False, _
                                                   Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, _
                                                   Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, _
                                                   Optional ByVal ReferencedInstanceID As String = "",
                                                   Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim CurrentSnapShot As VeltaNoSnapShot = Nothing
        If ForLoadOrCopy = False Then CurrentSnapShot = MakeObjectSnapShot()
        ' Guarantees SetReference below always has a second collection to search.
        If ExtendedObjectsCollection Is Nothing Then ExtendedObjectsCollection = New VeltaNoDictionary
        ' The first item is the type name or the object itself and is not used.
        Dim trashObj = ObjectSnapShot.ReadItem 'TypeName 'Used to exclude this
        ' Magic cloning reads the stored ID only to move past it, then gives the object a new one,
        ' while the common ID read below is kept.
        If VeltaNoMagic Then 'The ID will be regenerated when invoqing "Magic" clone processes
            _ObjectID = ObjectSnapShot.ReadItem()
            _ObjectID = VeltaNoBaseObject.GenerateSubID()
        Else
            _ObjectID = ObjectSnapShot.ReadItem()
        End If
        Dim LocalInstanceID As String = ObjectSnapShot.ReadItem
        _InstanceID = LocalInstanceID
        ' A non-blank ReferencedInstanceID overrides the stored instance ID.
        If ReferencedInstanceID.Trim <> "" Then
            _InstanceID = ReferencedInstanceID
        End If

        _CommonID = ObjectSnapShot.ReadItem
        _CreationError = ObjectSnapShot.ReadItem
        _ReadOnly = CBool(ObjectSnapShot.ReadItem)
        _IsSystem = ObjectSnapShot.ReadItem
        _IsDeleted = ObjectSnapShot.ReadItem
        _IsRemoved = ObjectSnapShot.ReadItem()

        ' In the save/copy form, references are stored as "ID|key" strings and are resolved here.
        ' LoadedVeltaNoBaseObjects must not be Nothing in this branch. In the undo form the file
        ' path is not in the snapshot, so _FilePath keeps its current value.
        If ForLoadOrCopy = True Then
            _ValidFromRevision = ConvertListOfGuidsInVeltaNoDictionary(ObjectSnapShot.ReadItem, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _ValidUntilRevisions = ConvertListOfGuidsInVeltaNoDictionary(ObjectSnapShot.ReadItem, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            Dim SourceList As List(Of String) = ObjectSnapShot.ReadItem()
            _ClonedSiblings = ConvertListOfGuidsInVeltaNoDictionary(SourceList, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            _FilePath = ObjectSnapShot.ReadItem()
            Dim ParentObjectID As String = ObjectSnapShot.ReadItem()
            _ContextObject = SetReference(ParentObjectID, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
        Else
            _ValidFromRevision = ObjectSnapShot.ReadItem()
            _ValidUntilRevisions = ObjectSnapShot.ReadItem()
            _ClonedSiblings = ObjectSnapShot.ReadItem()
            _ContextObject = ObjectSnapShot.ReadItem
        End If
        ' The carriers are recreated for this object before reading, so option data from the
        ' previous state does not remain.
        _ValidForOptions = New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForValidOptions)
        _ValidForOptions.ReadConfigurationFromSnapShot(ObjectSnapShot)
        _InvalidForOptions = New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForInvalidOptions)
        _InvalidForOptions.ReadConfigurationFromSnapShot(ObjectSnapShot)

        ' Restoring a snapshot taken at creation (see the constructor and SaveObjectForUndo)
        ' reverts the creation by marking the object deleted and invalid.
        If ObjectSnapShot.InitialObjectCreation = True Then
            IsDeleted = True
            _StandardIsValid = False
        End If
        Return CurrentSnapShot
    End Function
    'When undoing/loading such a snapshot will use guids list and turn it into references.
    Protected Function ConvertListOfGuidsInVeltaNoDictionary(ByVal SourceList As List(Of String), _
                                                            ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, _
                                                            Optional ByVal ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        ' Resolves "ID|key" entries first among the loaded objects, then in the extended
        ' collection, keeping the key; unresolved entries are dropped. Each entry must contain
        ' "|".
        Dim CurrentVeltaNoDictionnary As New VeltaNoDictionary
        For Each currentObjectID As String In SourceList
            Dim CurrentObject As VeltaNoBaseObject = Nothing
            Dim IDAndDate = currentObjectID.Split("|")
            Dim UndoID = IDAndDate(0)
            Dim UndoDate = IDAndDate(1)
            If LoadedVeltaNoBaseObjects.ContainsKey(UndoID) = True Then
                CurrentObject = LoadedVeltaNoBaseObjects.Item(UndoID, -1)
            End If
            If CurrentObject Is Nothing Then
                If ExtendedObjectsCollection IsNot Nothing Then
                    If ExtendedObjectsCollection.ContainsKey(UndoID) = True Then
                        CurrentObject = ExtendedObjectsCollection.Item(UndoID, -1)
                    End If
                End If
            End If
            If CurrentObject IsNot Nothing Then
                CurrentVeltaNoDictionnary.Add(CurrentObject, UndoDate)
            End If
        Next
        Return CurrentVeltaNoDictionnary
    End Function
    ''' <summary>
    ''' Returns Nothing when neither collection has the ID; ExtendedObjectsCollection must not be
    ''' Nothing once the first lookup fails.
    ''' </summary>
    Protected Function SetReference(ByVal ObjectGUID As String, _
                                    ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, _
                                    ByVal ExtendedObjectsCollection As VeltaNoDictionary) As VeltaNoBaseObject
        Dim CurrentObject As VeltaNoBaseObject = Nothing
        Select Case True
            Case LoadedVeltaNoBaseObjects.ContainsKey(ObjectGUID)
                CurrentObject = LoadedVeltaNoBaseObjects.Item(ObjectGUID, -1)
            Case ExtendedObjectsCollection.ContainsKey(ObjectGUID)
                CurrentObject = ExtendedObjectsCollection.Item(ObjectGUID, -1)
        End Select
        Return CurrentObject
    End Function

    'Undo Save
    'Modify by Need at this level for undo
    Public Sub SaveObjectForUndo(Optional ByVal InitialCreation As Boolean = False)
        ' Records the state before a change, once per object per undo step: when the current undo
        ' data already reports this ObjectUndoID nothing is added, so the first snapshot keeps the
        ' earliest state. Callers must therefore call it before mutating. Without a session, or
        ' with snapshot creation disabled, nothing is recorded and the changed flag stays as it
        ' is.
        If Session Is Nothing Then Return
        If Session.UndoSnapShotCreationEnabled = False Then Return
        If Session.CurrentUndoDataStack(ObjectUndoID) = False Then
            Dim ObjectSnapShot As VeltaNoSnapShot = MakeObjectSnapShot()
            ObjectSnapShot.InitialObjectCreation = InitialCreation
            VeltaNoGlobalStuff.Session.AddToUndoDataStack(ObjectSnapShot)
            ' Change flags are raised only when a snapshot was actually taken.
            SetObjectHasChanged()
        End If
    End Sub
    ''' <summary>
    ''' Nothing is ignored, so the context cannot be cleared here; ForceContext behaves the same but
    ''' cannot be overridden.
    ''' </summary>
    Public Overridable Sub SetContext(ByVal ContextObject As VeltaNoObject)
        If ContextObject IsNot Nothing Then _ContextObject = ContextObject
    End Sub
    Public Sub ForceContext(ByVal ContextObject As VeltaNoObject)
        If ContextObject Is Nothing Then Return
        _ContextObject = ContextObject
    End Sub
    ''' <summary>
    ''' Returns the last segment with its separator: "A/B/" splits into "A", "B" and "", so "B/" is
    ''' returned. A value with no separator fails on index -1.
    ''' </summary>
    Public Shared Function GetObjectIDFromID(ByVal ID As String) As String
        If ID Is Nothing OrElse ID.Trim = "" Then Return ""
        Dim Coordinates = ID.Split("/"c)
        Return Coordinates(Coordinates.GetUpperBound(0) - 1) & "/"
    End Function
    ''' <summary>
    ''' First segment without its separator: "A/B/" gives "A", and an empty instance ID gives "".
    ''' </summary>
    Public Function GetTopInstanceFromInstanceID() As String
        Dim InstanceIDs = InstanceID.Split("/"c)
        Return InstanceIDs(0)
    End Function
    ''' <summary>
    ''' Compared case-insensitively against the stored path, which the setter may have made
    ''' relative; a different path is assigned and gives the object new object and common IDs.
    ''' </summary>
    Public Sub UpdateFilePath(ByVal CurrentFilePath As String)
        If CurrentFilePath.Trim.ToUpper <> FilePath.Trim.ToUpper Then
            FilePath = CurrentFilePath
            _ObjectID = GenerateSubID()
            _CommonID = GenerateSubID()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk of the sibling links keyed by ID, so cycles end and each object appears
    ''' once. Example: A linked to B and B linked to C gives A, B and C from any of them. A passed
    ''' dictionary that already holds Me's ID makes Add throw.
    ''' </summary>
    Public Function GetClonedFamily(Optional ClonedFamilySoFar As Dictionary(Of String, VeltaNoBaseObject) = Nothing) As Dictionary(Of String, VeltaNoBaseObject)
        If ClonedFamilySoFar Is Nothing Then ClonedFamilySoFar = New Dictionary(Of String, VeltaNoBaseObject)
        ClonedFamilySoFar.Add(ID, Me)
        For Each SkyObject In ClonedSiblings.List
            If Not ClonedFamilySoFar.ContainsKey(SkyObject.ID) Then
                ClonedFamilySoFar = SkyObject.GetClonedFamily(ClonedFamilySoFar)
            End If
        Next
        Return ClonedFamilySoFar
    End Function
    Public Sub UpdateOptionsFlags(ByVal CorrespondenciesObjectList As VeltaNoDictionary)
        _ValidForOptions.UpdateOptionsID(CorrespondenciesObjectList)
        _InvalidForOptions.UpdateOptionsID(CorrespondenciesObjectList)
    End Sub

    ' Connection to configuration tools item
    Public Overridable Function GetHigherLevelConfigurationTools(Optional ConfigurationToolsFoundSoFar As VeltaNoDictionary = Nothing, _
                                                                 Optional TopMostClonedObject As VeltaNoObject = Nothing) As VeltaNoDictionary
        ' Walks up the parent chain collecting each parent's ChildConfigurationTools; a parent
        ' that is a graphical grouping whose system owner has configuration tools redirects the
        ' walk to that owner. The walk ends at an object without parent or at TopMostClonedObject.
        If ConfigurationToolsFoundSoFar Is Nothing Then ConfigurationToolsFoundSoFar = New VeltaNoDictionary
        If Me.Parent(False) Is Nothing Then
            Return ConfigurationToolsFoundSoFar
        End If
        If Parent(False).ChildConfigurationTools IsNot Nothing Then
            ConfigurationToolsFoundSoFar.Add(Parent(False).ChildConfigurationTools, "")
        End If
        Dim CurrentGraphicalGrouping As VeltaNoGraphicalGrouping = TryCast(Parent(False), VeltaNoGraphicalGrouping)
        If CurrentGraphicalGrouping IsNot Nothing Then
            If CurrentGraphicalGrouping.SystemOwner IsNot Nothing Then
                If CurrentGraphicalGrouping.SystemOwner.ConfigurationTools(Nothing, False) IsNot Nothing Then
                    Return CurrentGraphicalGrouping.SystemOwner.GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar, TopMostClonedObject)
                End If
            End If
        End If
        If Me Is TopMostClonedObject Then
            Return ConfigurationToolsFoundSoFar
        Else
            Return Parent(False).GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar)
        End If
    End Function

    ''' <summary>
    ''' True only when Me is attached to its root and another clone family member is attached to
    ''' some other context.
    ''' </summary>
    Public Function IsOverloadedCloneObject() As Boolean
        If ContextObject Is Nothing = True Or RootObject Is Nothing = True Then Return False
        If ContextObject Is RootObject = False Then Return False
        Dim CloneGroup As Dictionary(Of String, VeltaNoBaseObject) = GetClonedFamily()
        For Each SkyObject In CloneGroup
            If SkyObject.Value Is Me = False Then
                If SkyObject.Value.ContextObject Is RootObject = False Then Return True
            End If
        Next
        Return False
    End Function

    Public Sub CleanOptionInfo(ByVal OptionID As String)
        _ValidForOptions.CleanOptionInfo(OptionID)
        _InvalidForOptions.CleanOptionInfo(OptionID)
    End Sub

    ''' <summary>
    ''' Checks both carriers, so an object excluded for the option also counts as assigned.
    ''' </summary>
    Public Function IsAssignedToOption(ByVal CurrentOption As VeltaNoOption) As Boolean
        If _ValidForOptions.IsOptionUsed(CurrentOption) = True Then Return True
        If _InvalidForOptions.IsOptionUsed(CurrentOption) = True Then Return True
        Return False
    End Function
#End Region

#Region "Generate Specific ids"
    'Used to reset IDs when undoing or pasting
    ''' <summary>
    ''' Generate a nation global unique ID. Used only in session.
    ''' </summary>
    ''' <returns>New GUID as String with Object separator</returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateSubID() As String
        ' A new GUID string ending with the separator, so results can be joined into instance
        ' paths.
        Return Guid.NewGuid().ToString & cstInstanceIDSeparator
    End Function
#End Region

#Region "Basic values"


    ''' <summary>
    ''' Will be overloaded for all classes
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        ' Copies flags and the file path only; IDs, IsDeleted, the undo ID and all references are
        ' left to SetIDsAfterClone and ProcessReferencesAfterReadBasicValues. Always returns True
        ' in this class.
        Dim AllOK As Boolean = False
        _CreationError = SourceObject._CreationError
        _ReadOnly = SourceObject._ReadOnly
        _IsSystem = SourceObject._IsSystem
        _FilePath = SourceObject._FilePath
        _IsRemoved = SourceObject._IsRemoved
        _LoadResolved = SourceObject._LoadResolved
        Return True
    End Function
    ''' <summary>
    '''     This process is used for cloining
    ''' </summary>
    ''' <param name="ParentLogicalPath"></param>
    ''' <param name="SourceObject"></param>
    ''' <param name="CopiedObjectsCollection"></param>
    ''' <param name="ExternalObjectsCollection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary, _
                                                                 ByVal SourceObject As VeltaNoBaseObject, _
                                                                 ByVal CopiedSourceObject As VeltaNoObject, _
                                                                 ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, _
                                                                 ByVal ExternalObjectsCollection As VeltaNoDictionary, _
                                                                 ByVal WithOptions As Boolean) As Boolean

        'The ParentLogicalPath is gathered right after the object is logged.

        'The highest parent will be the most recent object child of parent in the current process.
        'In some cases, externally reffered objects, clones from object with context can be skipped and VeltaNoBaseObjects 
        'Such as clon from objects where ther whole context is duplicated, this object will be the ParentObject.
        Dim ParentObject As VeltaNoBaseObject = ParentLogicalPath.List(ParentLogicalPath.Count - 1)
        ' Second cloning phase: sets context, options, revision lists and siblings of this copy
        ' from SourceObject. ParentLogicalPath must not be empty, as its last entry is the parent
        ' used here. Cases are tried in order, and the first one ensures
        ' SourceObject.ContextObject is not Nothing in the later ones.
        Dim RootObject = ParentObject.RootObject
        'If the object to be copied or saved are Context objects, then they will be replace by the source object
        If RootObject.IsRootObjectParent Then RootObject = CopiedSourceObject

        Select Case True
            Case SourceObject.ContextObject Is Nothing 'And the root parent isnot a system owner
                ' An unresolved source hands over its pending load strings, so the copy resolves
                ' them later in ProcessReferencesAfterLoad; a resolved source without context
                ' gives a deleted copy.
                If SourceObject.LoadResolved = False Then
                    _ContextObjectID = SourceObject._ContextObjectID
                    _LoadedValidFromRevisionIDList = SourceObject._LoadedValidFromRevisionIDList
                    _LoadedValidUntilRevisionIDList = SourceObject._LoadedValidUntilRevisionIDList
                    _ValidForOptions.LoadFromConfigurationCarrier(SourceObject._ValidForOptions, CopiedObjectsCollection)
                    _InvalidForOptions.LoadFromConfigurationCarrier(SourceObject._InvalidForOptions, CopiedObjectsCollection)
                    _LoadedClonedSibblingsIDList = SourceObject._LoadedClonedSibblingsIDList
                Else
                    IsDeleted = True
                End If

            ' Context copied in the same operation: every reference is remapped onto the copies,
            ' with ExternalObjectsCollection as fallback.
            Case CopiedObjectsCollection.ContainsKeyAsObject(SourceObject.ContextObject)
                _ContextObject = CopiedObjectsCollection.ItemByObject(SourceObject.ContextObject)
                _ValidForOptions.LoadFromConfigurationCarrier(SourceObject._ValidForOptions, CopiedObjectsCollection)
                _InvalidForOptions.LoadFromConfigurationCarrier(SourceObject._InvalidForOptions, CopiedObjectsCollection)
                _ValidFromRevision = LoadVeltaNoDictionaryFromCopiedObjects(SourceObject._ValidFromRevision, CopiedObjectsCollection, ExternalObjectsCollection)
                _ValidUntilRevisions = LoadVeltaNoDictionaryFromCopiedObjects(SourceObject._ValidUntilRevisions, CopiedObjectsCollection, ExternalObjectsCollection)
                _ClonedSiblings = LoadVeltaNoDictionaryFromCopiedObjects(SourceObject._ClonedSiblings, CopiedObjectsCollection, ExternalObjectsCollection)

            ' Context already on the path being copied, with options: the copy keeps the original
            ' context and unmapped option data, and its revision history becomes the root's
            ' current revision.
            Case ParentLogicalPath.ContainsKey(SourceObject.ContextObject.ID) And WithOptions 'Clone from existing context
                _ContextObject = SourceObject.ContextObject
                _ValidForOptions.LoadFromConfigurationCarrier(SourceObject._ValidForOptions, Nothing)
                _InvalidForOptions.LoadFromConfigurationCarrier(SourceObject._InvalidForOptions, Nothing)
                Dim CurrentConfigurationTools = ParentObject.RootObject.ConfigurationTools(Nothing, False)
                AssignToCurrentRev(CurrentConfigurationTools)
                _ClonedSiblings = LoadVeltaNoDictionaryFromCopiedObjects(SourceObject._ClonedSiblings, CopiedObjectsCollection)

            'The last clause to decide is design objects cloned from object where context is later in the process. However can be cloned object without context
            Case SourceObject.WillObjectShareSameParentSystemAfterCopy(ParentObject) AndAlso Not ParentLogicalPath.ContainsKey(SourceObject.SystemOwner.ID)
                'If the object will be OK with other system owner while cloned, it should not be attached to the root parent
                _ContextObject = RootObject
                ' Attached to the destination root; the revision history is copied, and only the
                ' object that started the copy is moved to the current revision.
                _ValidForOptions.LoadFromConfigurationCarrier(SourceObject._ValidForOptions, Nothing)
                _InvalidForOptions.LoadFromConfigurationCarrier(SourceObject._InvalidForOptions, Nothing)
                Dim CurrentConfigurationTools = ParentObject.RootObject.ConfigurationTools(Nothing, False)
                _ValidFromRevision = New VeltaNoDictionary(SourceObject._ValidFromRevision)
                _ValidUntilRevisions = New VeltaNoDictionary(SourceObject._ValidUntilRevisions)
                If Me Is CopiedSourceObject Then
                    AssignToCurrentRev(CurrentConfigurationTools)
                End If
                _ClonedSiblings = LoadVeltaNoDictionaryFromCopiedObjects(SourceObject._ClonedSiblings, CopiedObjectsCollection)

            ' Objects on the clipboard are attached to the root and placed in its current revision
            ' and active leaf options; Or evaluates both clipboard checks.
            Case Session.ClipBoard.CopiedObjets(SourceObject) Or
                                 Session.ClipBoard.InternallyCopiedObjets(SourceObject) 'The Object will be cloned twice
                'The Object will be cut and pasted in one step
                _ContextObject = RootObject
                Dim CurrentConfigurationTools = RootObject.ConfigurationTools(Nothing, False)
                AssignToCurrentRev(CurrentConfigurationTools)
                AssignToActiveLeafOptions(CurrentConfigurationTools)
                _ClonedSiblings = LoadVeltaNoDictionaryFromCopiedObjects(SourceObject._ClonedSiblings, CopiedObjectsCollection)

            ' No case applies, so the copy is marked deleted.
            Case Else
                IsDeleted = True
        End Select

        Return True
    End Function
    ''' <summary>
    ''' Decides the copy's IDs by purpose. Save keeps IDs; a source that is its own root keeps its
    ''' instance ID, others take CurrentInstanceID. Save-as without instance gets new IDs, otherwise
    ''' keeps IDs under CurrentInstanceID. Copy and instancing take CurrentInstanceID and keep IDs
    ''' when a top instance is declared or the context was already cloned, else get new ones. Other
    ''' purposes leave the blank copy's IDs unchanged.
    ''' </summary>
    Protected Overridable Sub SetIDsAfterClone(ByVal SourceObject As VeltaNoBaseObject, _
                                               ByVal ParentObject As VeltaNoBaseObject, _
                                               ByVal ClonedObjectCollection As VeltaNoCloningDictionary, _
                                               ByVal CommonIDManager As VeltaNoCommonIDManager, _
                                               ByVal Purpose As VeltaNoClipBoard.CloningPurpose, _
                                               ByVal CurrentInstanceID As String, _
                                               ByVal TopInstanceDeclared As Boolean)
        Select Case True
            Case Purpose = VeltaNoClipBoard.CloningPurpose.ForSave
                Select Case True
                    Case SourceObject Is SourceObject.RootObject
                        _ObjectID = SourceObject._ObjectID
                        _CommonID = SourceObject._CommonID
                        _InstanceID = SourceObject._InstanceID
                    Case Else
                        _ObjectID = SourceObject._ObjectID
                        _CommonID = SourceObject._CommonID
                        _InstanceID = CurrentInstanceID 'The instance Id was changed in the light of a new file name.
                End Select
            Case Purpose = VeltaNoClipBoard.CloningPurpose.ForSaveAs
                If CurrentInstanceID.Trim = "" Then
                    GenerateNewObjectIDsForCloning(SourceObject, CommonIDManager)
                Else
                    _ObjectID = SourceObject._ObjectID
                    _CommonID = SourceObject._CommonID
                    _InstanceID = CurrentInstanceID
                End If
            Case Purpose = VeltaNoClipBoard.CloningPurpose.ForCopy Or Purpose = VeltaNoClipBoard.CloningPurpose.ForInstanciating
                _InstanceID = CurrentInstanceID 'Will not change in this case. but the path in the file name needs to change
                Select Case True
                    Case _InstanceID = ""
                        GenerateNewObjectIDsForCloning(SourceObject, CommonIDManager)
                    Case TopInstanceDeclared, ClonedObjectCollection.ContainsKeyAsObject(SourceObject.ContextObject)
                        _ObjectID = SourceObject._ObjectID 'Direct link
                        _CommonID = SourceObject._CommonID 'Not Only direct link because it can be the same object
                    Case Else 'Brings new ID because it will have a new instance
                        GenerateNewObjectIDsForCloning(SourceObject, CommonIDManager)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' New object ID; the common ID is whatever the manager returns for the source's common ID.
    ''' </summary>
    Private Sub GenerateNewObjectIDsForCloning(ByVal SourceObject As VeltaNoBaseObject, ByRef CommonIDManager As VeltaNoCommonIDManager)
        _ObjectID = VeltaNoBaseObject.GenerateSubID
        _CommonID = CommonIDManager.GetCorrespondingCommonID(SourceObject._CommonID)
    End Sub
    ''' <summary>
    ''' Creates a blank copy of the same runtime type, sets IDs before basic values, and registers
    ''' the pair in ClonedObjectCollection when the values were read, which lets CreateClonedObjects
    ''' recognise the source later.
    ''' </summary>
    Private Function GetPreClonedObject(ByVal ClonedParentObject As VeltaNoBaseObject, _
                                        ByVal ClonedObjectCollection As VeltaNoCloningDictionary, _
                                        ByVal CommonIDManager As VeltaNoCommonIDManager, _
                                        ByVal Purpose As VeltaNoClipBoard.CloningPurpose, _
                                        ByVal CurrentInstanceID As String, _
                                        ByVal TopInstanceDeclared As Boolean) As VeltaNoBaseObject
        Dim ClonedObject As VeltaNoBaseObject = GetBlankVeltaNoObject(Me.GetType.FullName)
        ClonedObject.SetIDsAfterClone(Me, ClonedParentObject, ClonedObjectCollection, CommonIDManager, Purpose, CurrentInstanceID, TopInstanceDeclared)
        If ClonedObject.ReadBasicValuesFromObject(Me) = True Then
            ClonedObjectCollection.Add(Me, ClonedObject)
        End If
        Return ClonedObject
    End Function

    Public Overridable Function CreateClonedObjects(ByVal ClonedParentObject As VeltaNoBaseObject, _
                                                    ByVal CommonIDManager As VeltaNoCommonIDManager, _
                                                    ByRef ClonedObjectCollection As VeltaNoCloningDictionary, _
                                                    ByVal Purpose As VeltaNoClipBoard.CloningPurpose, _
                                                    ByVal CurrentInstanceID As String, _
                                                    ByVal TopinstanceDeclared As Boolean, _
                                                    ByVal RootObjectSaved As VeltaNoObject, _
                                                    ByVal ForCut As Boolean, ByVal WithOptions As Boolean, _
                                                    ByRef ExternalObjectsCollection As VeltaNoDictionary) As VeltaNoBaseObject
        ' A source already cloned in this operation returns Nothing, so shared or cyclic
        ' references are copied once.
        If ClonedObjectCollection.ContainsKeyAsObject(Me) = True Then Return Nothing
        Dim ClonedObject As VeltaNoBaseObject = GetPreClonedObject(ClonedParentObject, ClonedObjectCollection, CommonIDManager, _
                                                                  Purpose, CurrentInstanceID, TopinstanceDeclared)
        Return ClonedObject
    End Function
    ''' <summary>
    ''' Also raises the session-wide structure flag, which ResetObjectHasChanged does not clear.
    ''' </summary>
    Public Sub SetObjectHasChanged()
        _ObjectHasChanged = True
        VeltaNoSession.DataStructureChanged = True
    End Sub
    ''' <summary>
    ''' Clears the option carrier caches once per object: the undo ID is recorded in
    ''' AlreadyResetObjects, and a second visit returns False.
    ''' </summary>
    Public Overridable Function ResetCashedValues(ByVal ResetChildrenCash As Boolean _
                                                  , Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If AlreadyResetObjects Is Nothing Then
            AlreadyResetObjects = New HashSet(Of String)
        End If
        If AlreadyResetObjects.Contains(ObjectUndoID) Then Return False
        AlreadyResetObjects.Add(ObjectUndoID)

        If _ValidForOptions IsNot Nothing Then _ValidForOptions.ResetCashedValues()
        If _InvalidForOptions IsNot Nothing Then _InvalidForOptions.ResetCashedValues()
        Return True
    End Function

    'Root object only validation process
    Public Overridable Function IsValidBecauseOfOption(ByVal SourceOption As VeltaNoOption) As Boolean
        ' Requires standard validity first, then asks only the valid-for carrier.
        If IsValid(False, False) = False Then Return False
        Return _ValidForOptions.IsOptionUsed(SourceOption)
    End Function
    Public Overridable Function WasBornWithSpecifiedRevision(ByVal SpecifiedRevision As VeltaNoRevision) As Boolean
        ' Looks up the valid-from entry keyed by the root configuration tools' ID; without root
        ' tools the answer is False.
        Dim CurrentConfigurationTools As VeltaNoConfigurationTools = RootObject.ConfigurationTools(Nothing, False)
        If CurrentConfigurationTools Is Nothing Then Return False
        If SpecifiedRevision Is _ValidFromRevision(CurrentConfigurationTools.ID, -1) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies the outer list only; the inner configuration lists are shared with the carrier.
    ''' </summary>
    Public Function GetCompatibleConfigurations() As List(Of List(Of String))
        Dim CompatibleConfigurationList As New List(Of List(Of String))
        For Each ConfigurationSet In _ValidForOptions.Configurations
            CompatibleConfigurationList.Add(ConfigurationSet)
        Next
        Return CompatibleConfigurationList
    End Function
    ''' <summary>
    ''' Depth-first search through the siblings, ending cycles by ID. Me is returned if valid even
    ''' when it is removed. A sibling is returned only when it is not removed; a valid removed
    ''' sibling ends the search with Nothing. Every sibling must be a VeltaNoObject, or the For Each
    ''' conversion throws.
    ''' </summary>
    Public Overridable Function GetFirstValidClonedSibbling(Optional ByVal FoundSibblingsSoFar As VeltaNoDictionary = Nothing) As VeltaNoBaseObject
        ' Me wins immediately when valid, before any sibling is visited.
        If Me.IsValid = True Then Return Me
        If FoundSibblingsSoFar Is Nothing Then
            FoundSibblingsSoFar = New VeltaNoDictionary
            FoundSibblingsSoFar.Add(Me, "")
        End If
        Dim FirstValidClonedSibbling As VeltaNoBaseObject = Nothing
        For Each SkyObject As VeltaNoObject In ClonedSiblings.List
            If Not FoundSibblingsSoFar.ContainsKey(SkyObject.ID) Then
                If SkyObject.IsValid = True Then
                    FirstValidClonedSibbling = SkyObject
                    Exit For
                Else
                    FoundSibblingsSoFar.Add(SkyObject, "")
                    FirstValidClonedSibbling = SkyObject.GetFirstValidClonedSibbling(FoundSibblingsSoFar)
                    If FirstValidClonedSibbling IsNot Nothing Then Exit For
                End If
            End If
        Next
        If FirstValidClonedSibbling IsNot Nothing = True AndAlso FirstValidClonedSibbling.IsRemoved = False Then
            Return FirstValidClonedSibbling
        Else
            Return Nothing
        End If
    End Function
    Public Overridable Sub VBETA106_Upgrade()
    End Sub
    Public Overridable Sub Upgrade()
    End Sub

    ''' <summary>
    ''' False only for an instance with a file path whose root allows lazy loading; every other case
    ''' is resolved during load.
    ''' </summary>
    Public Function ShouldResolveDuringLoad(ByVal RootObject As VeltaNoObject) As Boolean
        Select Case True
            Case _InstanceID = ""
                Return True
            Case _FilePath.Trim = ""
                Return True
            Case _FilePath.Trim <> "" And RootObject.LazyLoadAllowed = False
                Return True
        End Select
        Return False
    End Function

    Public Sub RemoveReadOnlyFlag()
        _ReadOnly = False
    End Sub
    Public Overridable Function ShouldBeSaved() As Boolean
        If _IsDeleted Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Only the object ID changes; the common and instance IDs stay.
    ''' </summary>
    Public Overridable Sub ResetObjectID(Optional ByVal ParentObject As VeltaNoObject = Nothing)
        _ObjectID = GenerateSubID()
    End Sub

    ''' <summary>
    ''' Does nothing with fewer than two siblings. Otherwise each sibling drops this object and is
    ''' linked to the first sibling before this object's list is cleared, so they stay connected.
    ''' </summary>
    Public Sub RemoveFromCloneFamily()
        ' Example: A with siblings B and C: both drop A, B gains C and C gains B, and A's list is
        ' emptied, so B and C remain one family.
        If ClonedSiblings.Count < 2 Then Return
        Dim CurrentSibbling As VeltaNoBaseObject = ClonedSiblings.List(0)
        For Each SiblingToRemove As VeltaNoBaseObject In ClonedSiblings.List
            SiblingToRemove.ClonedSiblings.Remove(Me)
            If SiblingToRemove Is CurrentSibbling Then Continue For
            CurrentSibbling.ClonedSiblings.Add(SiblingToRemove, "")
            SiblingToRemove.ClonedSiblings.Add(CurrentSibbling, "")
        Next
        ClonedSiblings.Clear()
    End Sub
    ''' <summary>
    ''' In this class it only spreads the call over the clone family, using ProcessedObjects keyed
    ''' by undo ID to visit each member once.
    ''' </summary>
    Public Overridable Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        If ProcessedObjects Is Nothing Then ProcessedObjects = New VeltaNoDictionary
        If Not ProcessedObjects.ContainsKey(ObjectUndoID) Then
            ProcessedObjects.Add(Me, ObjectUndoID)
        Else
            Return
        End If

        For Each SkyObject In ClonedSiblings.List
            SkyObject.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        Next
    End Sub
    Public Overridable Sub SetDependenciesForPackage(ByVal PackagedObjects As VeltaNoDictionary, ByVal SourceBaseObject As VeltaNoBaseObject, _
                                                     Optional ByVal SourceObjectToPackage As VeltaNoWorkObject = Nothing)
    End Sub

    ''' <summary>
    ''' Clearing the calculated flag makes the next validation count as uncomputed.
    ''' </summary>
    Public Sub ClearConfigurationFlags(ByVal ExitingOptionIDs As HashSet(Of String))
        _ValidForOptions.MakeSureConfigurationSetIsValid(ExitingOptionIDs)
        _StandardValidationCalculated = False
    End Sub
    Public Overridable Sub EnforceSibblingLinks()
    End Sub
    Public Overridable Sub UpdateFilePathForNewEnvStructure(ByVal CorrectedFilePath As String)
        _FilePath = CorrectedFilePath
    End Sub
    ''' <summary>
    ''' Copies Me through an undo-form snapshot into a new instance of the same type, read with
    ''' VeltaNoMagic so it gets a new object ID but keeps the common ID, flags, revision lists,
    ''' options and siblings. The copy's creation snapshot is recorded so undo removes it, Me is
    ''' snapshotted before its sibling list changes, the two are linked both ways, and the copy's
    ''' context becomes Me's root when there is one.
    ''' </summary>
    Public Overridable Function VeltaNoMagicClone() As VeltaNoBaseObject
        Dim ObjectSnapShot As VeltaNoSnapShot = MakeObjectSnapShot()
        Dim objectType As String = Me.GetType.FullName
        Dim args() As Object = {New VeltaNoBlankObjectCreationFlag}

        Dim newObject As VeltaNoBaseObject = System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(objectType, True, System.Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing)
        newObject.ReadObjectSnapShot(ObjectSnapShot, True)
        newObject.SaveObjectForUndo(True)
        Me.SaveObjectForUndo()
        Me.AddToSibblingFamily(newObject)
        newObject.SetContext(Me.RootObject)
        Return newObject
    End Function
    ''' <summary>
    ''' Links both ways with empty keys; a Nothing sibling is ignored.
    ''' </summary>
    Public Sub AddToSibblingFamily(ByVal SibblingBaseObject As VeltaNoBaseObject)
        If SibblingBaseObject Is Nothing Then Return
        ClonedSiblings.Add(SibblingBaseObject, "")
        SibblingBaseObject.ClonedSiblings.Add(Me, "")
    End Sub

    ''' <summary>
    ''' Revision validity first; options are checked only for a configurable object in the standard
    ''' (non-FullConf) check, otherwise passing the revision check is enough.
    ''' </summary>
    Protected Overridable Function VeltaNoValidationTest(Optional ByVal FullConf As Boolean = False) As Boolean
        Dim AllOK As Boolean = False
        Dim ContextualConfigurationTools = ConfigurationTools(Me, FullConf)
        If IsValidForCurrentRevision(ContextualConfigurationTools) = True Then
            If IsObjectConfigurable(ContextualConfigurationTools) And FullConf = False Then
                Return IsValidForCurrentConfiguration(ContextualConfigurationTools)
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ' Revision based validation system
    Public Function IsValidForCurrentRevision(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        ' Valid when born at or before the current revision and not yet dead at it.
        Dim AllOK As Boolean = False
        If WasBornEarlierThanCurrentRevision(ContextualConfigurationTools) = False Then Return AllOK
        If IsStillAliveForCurrentRevision(ContextualConfigurationTools) = False Then Return AllOK
        Return True
    End Function 'IsValidForCurrentRevision
    ''' <summary>
    ''' With no valid-from entries the object is always born. Otherwise each entry climbs the
    ''' configuration tools until one owns that revision, then positions are compared: with R1, R2,
    ''' R3 and current R2, an entry R1 or R2 counts as born and R3 does not. A current revision
    ''' missing from the list has index -1, so no entry counts.
    ''' </summary>
    Protected Overridable Function WasBornEarlierThanCurrentRevision(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        If _ValidFromRevision.Count = 0 Then Return True
        If ContextualConfigurationTools Is Nothing Then Return False
        Dim ParentRevisions As VeltaNoDictionary = Nothing
        For Each SkyRev As VeltaNoRevision In _ValidFromRevision.List
            Dim CurrentConfigurationTools As VeltaNoConfigurationTools = ContextualConfigurationTools
            Dim TimeShared As Boolean = False
            Do While CurrentConfigurationTools IsNot Nothing
                ParentRevisions = CurrentConfigurationTools.Revisions
                If ParentRevisions.List.IndexOf(SkyRev) = -1 Then
                    CurrentConfigurationTools = CurrentConfigurationTools.ConfigurationTools(CurrentConfigurationTools, False)
                Else
                    TimeShared = True
                    Exit Do
                End If
            Loop
            If TimeShared = True Then
                If Not ParentRevisions.List.IndexOf(SkyRev) > ParentRevisions.List.IndexOf(CurrentConfigurationTools.CurrentRevision) Then Return True
            End If
        Next
        Return False
    End Function 'WasBornEarlierThanCurrentRevision
    ''' <summary>
    ''' No valid-until entries means alive; entries without configuration tools mean not alive.
    ''' </summary>
    Protected Overridable Function IsStillAliveForCurrentRevision(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        If _ValidUntilRevisions.Count = 0 Then Return True
        If ContextualConfigurationTools Is Nothing Then Return False
        If HasDiedBeforeCurrentRev(ContextualConfigurationTools) = True Then Return False
        Return True
    End Function 'IsStillAliveForCurrentRevision
    ''' <summary>
    ''' Dead when a valid-until revision sits at or before the current one: with R1, R2, R3 and
    ''' current R2, until R2 is dead and until R3 is not. Entries outside these tools' revisions
    ''' send the whole list to the parent tools recursively.
    ''' </summary>
    Protected Overridable Function HasDiedBeforeCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        Dim ParentRevisions As VeltaNoDictionary = ContextualConfigurationTools.Revisions
        For Each SkyRev As VeltaNoRevision In _ValidUntilRevisions.List
            If ParentRevisions.List.IndexOf(SkyRev) <> -1 Then
                If Not ParentRevisions.List.IndexOf(SkyRev) > ParentRevisions.List.IndexOf(ContextualConfigurationTools.CurrentRevision) Then Return True
            Else
                Dim ParentConfigurationTools As VeltaNoConfigurationTools = ContextualConfigurationTools.ConfigurationTools(ContextualConfigurationTools, False)
                If ParentConfigurationTools IsNot Nothing Then
                    If HasDiedBeforeCurrentRev(ParentConfigurationTools) Then Return True
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' No configuration tools clears the valid-from list. With tools and revisions, a current
    ''' revision replaces the list with that single revision keyed by the tools' ObjectID; without a
    ''' current revision the list keeps its contents.
    ''' </summary>
    Public Overridable Sub AssignToCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools)
        If IsObjectRevisable(ContextualConfigurationTools) = False Then
            _ValidFromRevision = New VeltaNoDictionary
        End If
        If ContextualConfigurationTools Is Nothing Then Return
        Dim ParentDictionnary As VeltaNoDictionary = ContextualConfigurationTools.Revisions
        If ParentDictionnary Is Nothing Then Return
        If ContextualConfigurationTools.CurrentRevision IsNot Nothing Then
            _ValidFromRevision = New VeltaNoDictionary
            _ValidFromRevision.Add(ContextualConfigurationTools.CurrentRevision, ContextualConfigurationTools.ObjectID)
        End If
    End Sub

    Public Sub RemoveFromCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools)
        ' Snapshot taken before any change so undo restores the old revision data. Without
        ' configuration tools the object is deleted. In the add branch the current revision goes
        ' into the valid-until list, which by HasDiedBeforeCurrentRev ends validity from the
        ' current revision on; it must be in the tools' list, or List(-1) throws.
        ResetValidationStatus()
        SaveObjectForUndo()
        If Not IsObjectRevisable(ContextualConfigurationTools) Then
            IsDeleted = True
        Else
            If _ValidFromRevision Is ContextualConfigurationTools.CurrentRevision Then
                IsDeleted = True
            Else
                Dim ParentDictionnary As VeltaNoDictionary = ContextualConfigurationTools.Revisions
                Dim PreviousIndex As Integer = ParentDictionnary.List.IndexOf(ContextualConfigurationTools.CurrentRevision)
                Dim NewIndex As Integer = PreviousIndex
                Me._ValidUntilRevisions.Add(DirectCast(ParentDictionnary.List(NewIndex), VeltaNoRevision), "")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only checks that configuration tools are present.
    ''' </summary>
    Protected Function IsObjectRevisable(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        Dim AllOK As Boolean = False
        If ContextualConfigurationTools Is Nothing Then
            AllOK = False
        Else
            AllOK = True
        End If
        Return AllOK
    End Function 'IsObjectRevisable
    ''' <summary>
    ''' Case order matters: missing tools or current revision give Editable; a sub-instance from an
    ''' external reference is judged again against its root's tools for its context with ForInstance
    ''' set, which prevents a second redirect; a current revision other than the latest, or a root
    ''' revision that is not open, gives Locked; an object born in the current revision is Editable
    ''' unless it is a nested external reference; anything else must be cloned first.
    ''' </summary>
    Public Overridable Function IsObjectRevisionLocked(Optional ByVal CurrentConfigurationTools As VeltaNoConfigurationTools = Nothing, _
                                                       Optional ByVal ForInstance As Boolean = False) As RevisionLockStatuses
        Select Case True
            Case CurrentConfigurationTools Is Nothing
                Return RevisionLockStatuses.Editable
            Case CurrentConfigurationTools.CurrentRevision Is Nothing
                Return RevisionLockStatuses.Editable
            Case IsSubInstance And Not ForInstance And FromExtRef
                If RootObject Is Nothing Then
                    Return RevisionLockStatuses.Editable
                Else
                    CurrentConfigurationTools = RootObject.ConfigurationTools(ContextObject, False)
                End If
                Return IsObjectRevisionLocked(CurrentConfigurationTools, True)
            Case Not CurrentConfigurationTools.CurrentRevision Is CurrentConfigurationTools.LatestRevision
                Return RevisionLockStatuses.Locked
            Case CurrentConfigurationTools.RootObject.ConfigurationTools(Nothing, False) Is Nothing
                Return RevisionLockStatuses.Editable
            Case CurrentConfigurationTools.RootObject.ConfigurationTools(Nothing, False).CurrentRevision.Status <> VeltaNoRevision.RevisionStatus.Open
                Return RevisionLockStatuses.Locked
            Case IsAsYoungAsCurrentRevision(CurrentConfigurationTools) = True
                If FromExtRef And Not IsTopMostInstance Then
                    Return RevisionLockStatuses.MustCloneFirst
                Else
                    Return RevisionLockStatuses.Editable
                End If
            Case Else
                Return RevisionLockStatuses.MustCloneFirst
        End Select
    End Function
    ''' <summary>
    ''' Climbs through the parents' configuration tools looking for each level's current revision
    ''' among the valid-from entries. An object without valid-from entries counts as young when the
    ''' tools hold a single open revision.
    ''' </summary>
    Private Function IsAsYoungAsCurrentRevision(ByVal CurrentConfigurationTools As VeltaNoConfigurationTools) As Boolean
        Do While CurrentConfigurationTools IsNot Nothing
            Dim CurrentRevision As VeltaNoRevision = CurrentConfigurationTools.CurrentRevision
            If _ValidFromRevision.Count = 0 AndAlso CurrentConfigurationTools.Revisions.Count = 1 AndAlso
                CurrentConfigurationTools.CurrentRevision.Status = VeltaNoRevision.RevisionStatus.Open Then Return True
            For Each SkyRev As VeltaNoRevision In _ValidFromRevision.List
                If SkyRev Is CurrentRevision Then Return True
            Next
            If CurrentConfigurationTools.Parent(False) Is Nothing Then Return False
            CurrentConfigurationTools = CurrentConfigurationTools.Parent(False).ConfigurationTools(CurrentConfigurationTools.Parent(False), False)
        Loop
        Return False
    End Function

    ''' <summary>
    ''' The aliases all have the value of Locked, so they cannot be told apart and any Case Locked
    ''' matches them.
    ''' </summary>
    Enum RevisionLockStatuses
        Editable
        MustCloneFirst
        Locked
        CompletellyRevisionLocked = Locked
        RevisionClosed = Locked
        RevisionLocked = Locked
        AffectedOnlyDuetoChildobjects = Locked
        LockedObjectEdited = Locked
    End Enum

    ''' <summary>
    ''' Editable returns Me and Locked returns Nothing; MustCloneFirst or ForceCloning makes a magic
    ''' clone in the current revision. The passed tools are replaced by the root's tools for Me. The
    ''' original leaves the current revision only when not from an external reference, and the
    ''' parent's caches switch from Me to the clone. FromExtRef and the parent are read before the
    ''' clone exists.
    ''' </summary>
    Protected Function GetOrCreateObjectBornedForCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, Optional ByVal ForceCloning As Boolean = False) As VeltaNoBaseObject
        If ForceCloning = False Then
            Select Case IsObjectRevisionLocked(ContextualConfigurationTools, False)
                Case RevisionLockStatuses.Editable
                    Return Me
                Case RevisionLockStatuses.Locked
                    Return Nothing
            End Select
        End If
        Dim CurrentFromExtRef As Boolean = FromExtRef
        ContextualConfigurationTools = Nothing
        If RootObject IsNot Nothing Then ContextualConfigurationTools = RootObject.ConfigurationTools(Me, False)
        Dim OldParentObject As VeltaNoObject = Parent(False)
        Dim NewObject As VeltaNoBaseObject = VeltaNoMagicClone()
        NewObject.AssignToCurrentRev(ContextualConfigurationTools)
        If CurrentFromExtRef = False Then
            RemoveFromCurrentRev(ContextualConfigurationTools)
        End If
        RemoveFromCashes(OldParentObject)
        NewObject.AddToCashes(OldParentObject)
        ResetValidationStatus()
        Return NewObject
    End Function
    ''' <summary>
    ''' Keeps only valid-from entries that are the current revision and clears valid-until; walking
    ''' backwards keeps indexes valid while removing. Example: R1, R2, R3 with current R2 leaves
    ''' only R2.
    ''' </summary>
    Public Sub ResetForCurrentRevision(ByVal CurrentRevision As VeltaNoRevision)
        If CurrentRevision Is Nothing Then Return
        For i As Integer = _ValidFromRevision.Count - 1 To 0 Step -1
            Dim SkyRev = TryCast(_ValidFromRevision.List(i), VeltaNoRevision)
            If SkyRev IsNot CurrentRevision Then _ValidFromRevision.Remove(i)
        Next
        _ValidUntilRevisions.Clear()
    End Sub
#End Region

#Region "Option Management"
    ''' <summary>
    ''' No tools resets the valid options to empty. Root-level tools (no parent) or no active leaf
    ''' options leave everything unchanged, with no snapshot. Otherwise it snapshots, optionally
    ''' resets, records the active configuration and lifts this object's exclusions.
    ''' </summary>
    Public Overridable Sub AssignToActiveLeafOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, Optional ByVal Reset As Boolean = True)
        If ContextualConfigurationTools Is Nothing Then
            _ValidForOptions = New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForValidOptions)
        Else
            If ContextualConfigurationTools.Parent(False) Is Nothing Then Return
            If ContextualConfigurationTools.ActiveLeafOptions.Count = 0 Then Return
            SaveObjectForUndo()
            If Reset = True Then
                _ValidForOptions = New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForValidOptions)
            End If
            _ValidForOptions.SetConfiguration(ContextualConfigurationTools)
            RemoveFromExcludedOptions(ContextualConfigurationTools)
        End If
    End Sub
    ''' <summary>
    ''' Snapshots first. Case order: a non-configurable object is deleted; an object replaced by an
    ''' external-reference clone is only marked removed; when the first active leaf is the baseline
    ''' option and nothing is excluded it is deleted; otherwise the current configuration and
    ''' exclusions are added as invalid, and the object is retired if no valid configuration
    ''' remains.
    ''' </summary>
    Public Sub RemoveFromCurrentOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, ByVal PotentiallyClonedObject As VeltaNoBaseObject)
        SaveObjectForUndo()
        Select Case True
            Case Not IsObjectConfigurable(ContextualConfigurationTools)
                IsDeleted = True
            Case IsClonedBecauseExtRefObject(PotentiallyClonedObject)
                IsRemoved = True
            Case ContextualConfigurationTools.ActiveLeafOptions(0) = ContextualConfigurationTools.BaseLineOption.ObjectID _
                                       And ContextualConfigurationTools.ExcludedRootOptions.Count = 0
                IsDeleted = True
            Case Else
                _InvalidForOptions.SetConfiguration(ContextualConfigurationTools)
                _InvalidForOptions.SetExcludedOptions(ContextualConfigurationTools.ExcludedRootOptions, VeltaNoConfigurationCarrier.ExclusionPurposes.ForRemove)
                DeleteIfContradictingOptions(PotentiallyClonedObject)
        End Select
        ResetValidationStatus()
    End Sub
    ''' <summary>
    ''' The snapshot is taken even when there is nothing to lift.
    ''' </summary>
    Protected Sub RemoveFromExcludedOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools)
        SaveObjectForUndo()
        If ContextualConfigurationTools.ExcludedRootOptions.Count = 0 Then Return
        _InvalidForOptions.SetExcludedOptions(ContextualConfigurationTools.ExcludedRootOptions, VeltaNoConfigurationCarrier.ExclusionPurposes.ForAssign)
    End Sub
    ''' <summary>
    ''' Needs configuration tools and a configurable type; overriding IsObjectTypeConfigurable is
    ''' how a type opts out.
    ''' </summary>
    Public Function IsObjectConfigurable(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        Select Case True
            Case ContextualConfigurationTools Is Nothing
                Return False
            Case IsObjectTypeConfigurable
                Return True
            Case Else
                Return False
        End Select
    End Function
    Public Overridable ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Counts valid configurations matched by the invalid carrier; when every one matches, the
    ''' object is retired, marked removed for an external-reference clone and deleted otherwise.
    ''' Example: two valid sets both matched gives 2 = 2. With no valid sets only option inclusion
    ''' objects reach the count, and 0 = 0 retires them.
    ''' </summary>
    Private Sub DeleteIfContradictingOptions(ByVal PotentiallyClonedObject As VeltaNoBaseObject)
        If _ValidForOptions.Configurations.Count = 0 AndAlso TryCast(Me, VeltaNoOptionInclusionObject) Is Nothing Then Return
        Dim ConfigurationCount As Integer = 0
        For Each CurrentValidOptionSet In _ValidForOptions.Configurations
            If _InvalidForOptions.MatchesForConfigurationSet(CurrentValidOptionSet) Then
                ConfigurationCount += 1
            End If
        Next
        If ConfigurationCount = _ValidForOptions.Configurations.Count Then
            SaveObjectForUndo()
            Select Case IsClonedBecauseExtRefObject(PotentiallyClonedObject)
                Case True
                    IsRemoved = True
                Case Else
                    IsDeleted = True
            End Select
            ResetValidationStatus()
        End If
    End Sub

    ''' <summary>
    ''' Returns Me when there are no tools, or when Me is not a nested external reference and fits
    ''' the current and excluded options. Otherwise it makes a magic clone placed in the current
    ''' revision and active options; the original drops out of the current options only when not
    ''' from an external reference, receiving the clone for the IsClonedBecauseExtRefObject check.
    ''' </summary>
    Protected Overridable Function GetorCreateObjectBornedForActiveOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, Optional ByVal ForceCloning As Boolean = False) As VeltaNoBaseObject
        If ContextualConfigurationTools Is Nothing Then Return Me
        If ForceCloning = False Then
            If Not (FromExtRef And Not IsTopMostInstance) Then
                If _ValidForOptions.IsCompatibleWithCurrentOptions(ContextualConfigurationTools) Then
                    If _InvalidForOptions.IsCompatibleWithExcludedOptions(ContextualConfigurationTools) Then
                        Return Me
                    End If
                End If
            End If
        End If
        ContextualConfigurationTools = Nothing
        If RootObject IsNot Nothing Then ContextualConfigurationTools = RootObject.ConfigurationTools(Me, False)
        Dim NewObject As VeltaNoBaseObject = VeltaNoMagicClone()
        NewObject.AssignToCurrentRev(ContextualConfigurationTools)
        NewObject.AssignToActiveLeafOptions(ContextualConfigurationTools)
        NewObject.ResetValidationStatus()
        If FromExtRef = False Then
            RemoveFromCurrentOptions(ContextualConfigurationTools, NewObject)
        End If
        ResetValidationStatus()
        Return NewObject
    End Function
    ''' <summary>
    ''' Without tools, any option constraint makes the object invalid. Otherwise it needs a matching
    ''' valid configuration here or up the chain, and no matching invalid configuration anywhere up
    ''' the chain.
    ''' </summary>
    Protected Overridable Function IsValidForCurrentConfiguration(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        If ContextualConfigurationTools Is Nothing Then
            If _ValidForOptions.Configurations.Count > 0 Or _InvalidForOptions.Configurations.Count > 0 Then Return False
            Return True
        End If
        Dim AllOK As Boolean = CheckForValidOptions(ContextualConfigurationTools)
        If AllOK Then
            AllOK = Not CheckForInvalidOptions(ContextualConfigurationTools)
        End If
        Return AllOK
    End Function
    Private Function CheckForValidOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        If ContextualConfigurationTools Is Nothing Then Return True
        Dim AllOK As Boolean
        Dim ConfigSet As HashSet(Of String) = ContextualConfigurationTools.CurrentConfiguration
        AllOK = _ValidForOptions.MatchesForConfigurationSet(ConfigSet)
        If Not AllOK Then
            ' Falls back to the parent tools through IsValidForCurrentConfiguration, so the
            ' parent's invalid options are checked as well; at the top, Nothing passes only when
            ' the object has no option constraints.
            Dim ParentConfigurationTools As VeltaNoConfigurationTools = ContextualConfigurationTools.ConfigurationTools(ContextualConfigurationTools, False)
            AllOK = IsValidForCurrentConfiguration(ParentConfigurationTools)
        End If
        Return AllOK
    End Function
    Private Function CheckForInvalidOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        ' Recurses to the parent tools until Nothing, returning True at the first level whose
        ' current configuration matches an invalid set.
        If ContextualConfigurationTools Is Nothing Then Return False
        Dim ConfigSet As HashSet(Of String) = ContextualConfigurationTools.CurrentConfiguration
        If _InvalidForOptions.Configurations.Count > 0 Then
            If _InvalidForOptions.MatchesForConfigurationSet(ConfigSet) Then Return True
        End If
        Dim ParentConfigurationTools As VeltaNoConfigurationTools = ContextualConfigurationTools.ConfigurationTools(ContextualConfigurationTools, False)
        Return CheckForInvalidOptions(ParentConfigurationTools)
    End Function

#End Region

End Class 'VeltaNoBaseObject
