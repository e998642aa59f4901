''' <summary>
''' The place of an object in the data structure. Objects (VeltaNoObject) and the links between
''' them (VeltaNoCompositionLink, VeltaNoRelationalLink) each answer these from their own data: an
''' object from its parent links, a link from its ends.
''' </summary>
Partial Public MustInherit Class VeltaNoBaseObject

    ''' <summary>
    ''' Indexing a base object with (FullConf, WithoutOverload) gives its validity, as IsValid.
    ''' </summary>
    Default Public ReadOnly Property DefaultIndexer(ByVal FullConf As Boolean, ByVal WithoutOverload As Boolean) As Boolean
        Get
            Return IsValid(FullConf, WithoutOverload)
        End Get
    End Property

    Public MustOverride Property Parent(Optional ByVal FullConf As Boolean = False) As VeltaNoObject
    Public MustOverride ReadOnly Property RootObject As VeltaNoObject
    Public MustOverride ReadOnly Property Project As VeltaNoProject
    Public MustOverride ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
    Public MustOverride ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
    Public MustOverride ReadOnly Property SystemOwner As VeltaNoSystem

    Public MustOverride Function GetSubObjectsCollection(ByVal RootObject As VeltaNoObject, Optional ByVal SubObjectsCollection As VeltaNoDictionary = Nothing, Optional ByVal ValidObjectsOnly As Boolean = False, Optional ByVal ForSave As Boolean = False, Optional ByVal FullConf As Boolean = False) As VeltaNoDictionary

    ''' <summary>Registers the object in the children caches of ParentObject.</summary>
    Public MustOverride Sub AddToCashes(ByVal ParentObject As VeltaNoObject)
    ''' <summary>Takes the object out of the children caches of ParentObject.</summary>
    Public MustOverride Sub RemoveFromCashes(ByVal ParentObject As VeltaNoObject)
    ''' <summary>Refreshes the object's entries in the children caches of ParentObject.</summary>
    Public MustOverride Function UpdateInCashes(ByVal ParentObject As VeltaNoObject) As VeltaNoBaseObject

    ''' <summary>Resets the cached values of the object and of its children.</summary>
    Public Function ResetCashedValues() As Boolean
        Return ResetCashedValues(True)
    End Function

End Class
