Imports System.IO
<System.Serializable()> _
Public Class VeltaNoProperty
    Inherits VeltaNoObject
    Implements VeltaNoInterfaces.IVeltaNoValueHolder


    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub


    Protected _PropertyDefinition As VeltaNoPropertyDefinition

    ''' <summary>
    ''' Creates a new object and adds it to the passed parent environment nd object.
    ''' </summary>
    ''' <param name="PropertyDefinition">The property definition to initalise the property with</param>
    ''' <remarks>This constructor is designed to be used to create a new object in a VeltaNoObject parent.
    ''' Revision lock checking HAS to be done before calling this constructor about parameters before calling
    ''' this constructor and not within it.</remarks>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal PropertyDefinition As VeltaNoPropertyDefinition, _
                   Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal PropertyObjectID As String = "", Optional ByVal OverwriteRevisionStatus As Boolean = False)
        ' A missing definition flags a creation error and leaves the default value, the colour
        ' fallback and the child-added event unset.
        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, OverwriteRevisionStatus, PropertyObjectID)
        Me._PropertyDefinition = PropertyDefinition
        If _PropertyDefinition Is Nothing Then
            Me._CreationError = True
            Exit Sub
        End If
        _Value = Definition.PropertyDefaultValue 'Default value for creation
        Me.VerifyInitialisedValue()
        ' Derived classes pass FromDerivedClass so that they can raise the child-added event
        ' themselves once their own setup is done.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public ReadOnly Property Definition() As VeltaNoPropertyDefinition
        Get
            Return Me._PropertyDefinition
        End Get
    End Property

    ''' <summary>
    ''' A link to another target is removed first. An unresolvable path stores "". A target under
    ''' the same root is stored as a CorrespondsTo link and _Value is left as it was. Any other
    ''' target keeps its path as text.
    ''' </summary>
    Private Sub SetVeltaNoObjectValue(ByVal Value As String)
        Dim ReferenceObject As VeltaNoObject = Session.GetObjectByHierarchicalPath(Value)
        If ReferenceObject IsNot Me.CorrespondsTo Then Me.CorrespondsTo = Nothing
        If ReferenceObject Is Nothing Then
            _Value = ""
            Exit Sub
        End If
        If SharesRootObjectWith(ReferenceObject) Then
            Me.CorrespondsTo = ReferenceObject
            Exit Sub
        End If
        _Value = Value
    End Sub

    Private _CorrespondsToCashed As Boolean = False
    Private _CashedCorrespondsTo As VeltaNoObject
    Private _CashedHierarchicalPath As String = ""

    ''' <summary>
    ''' The link target and its path are cached until the setter or ResetCashedValues clears
    ''' _CorrespondsToCashed.
    ''' </summary>
    Private Property CorrespondsTo() As VeltaNoObject
        Get
            If Me._CorrespondsToCashed = False Then
                Me._CashedCorrespondsTo = Nothing
                Dim ReferenceList As List(Of VeltaNoObject) = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "CorrespondsTo")
                If ReferenceList IsNot Nothing AndAlso ReferenceList.Count > 0 Then
                    Me._CashedCorrespondsTo = ReferenceList(0)
                    Me._CashedHierarchicalPath = _CashedCorrespondsTo.HierarchicalPathByString
                End If
            End If
            Return Me._CashedCorrespondsTo
        End Get
        Set(ByVal value As VeltaNoObject)
            Select Case True
                Case value Is Nothing
                    If Me.CorrespondsTo IsNot Nothing Then Me.UnlinkFrom(Me.CorrespondsTo, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
                Case value Is Me.CorrespondsTo
                Case Else
                    Me.LinkWith(value, "CorrespondsTo", Nothing, True)
            End Select
            ' Even a no-op assignment invalidates the cache, so the next read re-queries the
            ' links.
            Me._CorrespondsToCashed = False
        End Set
    End Property


#Region " VeltaNoProperty functionalities Implementation "

    Public Overridable Property Name() As String
        Get
            ' The setter ignores assignments, because the name always comes from the definition.
            If Me.Definition IsNot Nothing Then Return Me.Definition.Name Else Return ""
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public ReadOnly Property IsConfigurable() As Boolean
        Get
            Try
                ' A property with no definition is treated as configurable, as is any failure
                ' while reading the setting. Catalogue ID properties never are.
                If Me.Definition Is Nothing Then Return True
                If Me.Definition.IsCatalogueIDProperty(Me.ParentWorkObject) = True Then Return False
                Dim Configurable As String = Me.Definition.GetSettingByName("Configurable")(True)
                If Configurable = cstVeltaNoTRUE Then Return True
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Overrides ReadOnly Property IconName() As String
        Get
            Return "Property"
        End Get
    End Property

    Public Overloads ReadOnly Property ValueType() As VeltaNoSetting.Types Implements VeltaNoInterfaces.IVeltaNoValueHolder.ValueType
        Get
            ' Falls back to Text when there is no definition.
            If Me.Definition IsNot Nothing Then Return Me.Definition.PropertyType Else Return VeltaNoSetting.Types.Text
        End Get
    End Property

    Public Property ListType() As VeltaNoSetting.ListTypes
        Get
            If Me.Definition IsNot Nothing Then Return Me.Definition.PropertyListType Else Return VeltaNoSetting.ListTypes.None
        End Get
        Set(ByVal value As VeltaNoSetting.ListTypes)
            If Me.Definition IsNot Nothing Then Me.Definition.PropertyListType = value
        End Set
    End Property

    Public ReadOnly Property List(ByVal ParentObject As VeltaNoObject) As List(Of String) Implements VeltaNoInterfaces.IVeltaNoValueHolder.List
        Get
            If Me.Definition IsNot Nothing Then Return Me.Definition.PropertyList(ParentObject) Else Return New List(Of String)
        End Get
    End Property


    Public ReadOnly Property DisplayedValue(ByVal ParentObject As VeltaNoObject, Optional ByVal InterpretValue As Boolean = True) As String Implements VeltaNoInterfaces.IVeltaNoValueHolder.DisplayedValue
        Get
            If InterpretValue = True Then
                Return VeltaNoSetting.GetDisplayedValue(Me.GetValue(ParentObject), Me.ValueType, Nothing, True)
            Else
                ' An uninterpreted value skips query processing as well as display formatting.
                Return Me.GetValue(ParentObject, False)
            End If
        End Get
    End Property

    Protected Friend _QueryResults As New List(Of VeltaNoQueryResult)

    Public ReadOnly Property QueryResults() As List(Of VeltaNoQueryResult)
        Get
            Return Me._QueryResults
        End Get
    End Property

    Public ReadOnly Property IsWorkIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
        Get
            Return Me.Definition.IsWorkIDProperty(ParentWorkObject)
        End Get
    End Property

    Public ReadOnly Property IsCatalogueIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
        Get
            Return Me.Definition.IsCatalogueIDProperty(ParentWorkObject)
        End Get
    End Property

    Public Overrides Property [ReadOnly]() As Boolean
        Get
            If MyBase.ReadOnly = True Then Return True
            Return Me.Definition.IsReadOnlyProperty(Me.ParentWorkObject)
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Protected Friend _PreviousInterpretedValue As String = ""

    Public ReadOnly Property PreviousInterpretedValue() As String
        Get
            Return Me._PreviousInterpretedValue
        End Get
    End Property

    Public ReadOnly Property ParentWorkObject() As VeltaNoWorkObject
        Get
            Return TryCast(Me.Parent(False), VeltaNoWorkObject)
        End Get
    End Property


    Protected Friend _PreviousRawValue As String = ""

    Public ReadOnly Property PreviousRawValue() As String
        Get
            Return Me._PreviousRawValue
        End Get
    End Property

    Public ReadOnly Property ParentGraphicalElement() As VeltaNoGraphicalElement
        Get
            Return TryCast(Me.Parent(False), VeltaNoGraphicalElement)
        End Get
    End Property

    Public Overrides ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            Return MyBase.Environment(LoadIfEmpty)
        End Get
    End Property

    ''' <summary>
    ''' A shared flag used during data transfer from a catalogue to a work object when the catalogue displayed value is processed
    ''' This prevents the value from being taken by an eventual overridden displayed value.
    ''' </summary>
    ''' <value>True or False</value>
    ''' <remarks>If an image is created, having multiple images created does not work.
    ''' The last created image is taken, leading to this flag which clears out the system.</remarks>
    Public Shared Property CataloguePropertyTransfertInProcess() As Boolean
        Get
            Return _CataloguePropertyTransfertInProcess
        End Get
        Set(ByVal value As Boolean)
            _CataloguePropertyTransfertInProcess = value
        End Set
    End Property
    ''' <summary>
    ''' Shared by all instances, so setting it suppresses image processing for every property until
    ''' it is reset.
    ''' </summary>
    Private Shared _CataloguePropertyTransfertInProcess As Boolean

    Public ReadOnly Property ValueCanBeTypedIn() As Boolean
        Get
            ' Without a default query a value can always be typed in. Otherwise the definition
            ' decides.
            If Me.DefaultQuery Is Nothing Then Return True
            Return Me.Definition.ValueCanBeTypedIn
        End Get
    End Property

    Public Overrides ReadOnly Property IsCorrupted() As Boolean
        Get
            If Me._PropertyDefinition Is Nothing Then Return True
            Return False
        End Get
    End Property

    Public Property FromRenumberingProcess() As Boolean
        Get
            Return Me._FromRenumberingProcess
        End Get
        Set(ByVal value As Boolean)
            Me._FromRenumberingProcess = value
        End Set
    End Property
    Protected _FromRenumberingProcess As Boolean = False

    Public Property RawList(Optional ByVal ProcessQuery As Boolean = True) As String
        Get
            If Me.Definition IsNot Nothing Then Return Me.Definition(False, Nothing) Else Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property CleanName() As String
        Get
            Return VeltaNoSetting.GetCleanName(Me.Name)
        End Get
    End Property

    Public ReadOnly Property IsVisibleValueHolder() As Boolean Implements VeltaNoInterfaces.IVeltaNoValueHolder.IsVisibleValueHolder
        Get
            If Me.Definition Is Nothing Then Return True
            Return Me.Definition.IsVisibleProperty
        End Get
    End Property

    Public Property Priority() As VeltaNoPropertyDefinition.Priorities Implements VeltaNoInterfaces.IVeltaNoValueHolder.Priority
        Get
            If Me.Definition Is Nothing Then Return VeltaNoPropertyDefinition.Priorities.Context
            Return Me.Definition.Priority
        End Get
        Set(ByVal value As VeltaNoPropertyDefinition.Priorities)

        End Set
    End Property

    Public Property MappingOperation() As VeltaNoPropertyDefinition.MappingOperations
        Get
            If Me.Definition Is Nothing Then Return VeltaNoPropertyDefinition.MappingOperations.None
            Return Me.Definition.MappingOperation
        End Get
        Set(ByVal value As VeltaNoPropertyDefinition.MappingOperations)

        End Set
    End Property

    Public ReadOnly Property IsValueTypeNumerical() As Boolean Implements VeltaNoInterfaces.IVeltaNoValueHolder.IsValueTypeNumerical
        Get
            If Me.Definition Is Nothing Then Return False
            Return Me.Definition.IsValueTypeNumerical
        End Get
    End Property


    ''' <summary>
    ''' Created on first use and shared by every property.
    ''' </summary>
    Private Shared ReadOnly Property CalculationTable() As DataTable
        Get
            If _CalculationTable Is Nothing Then _CalculationTable = New DataTable
            Return _CalculationTable
        End Get
    End Property

    Private Shared _CalculationTable As DataTable

    Public Property ProcessQueries() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public ReadOnly Property ParentTerminalJunction() As VeltaNoTerminalJunction
        Get
            Return TryCast(Me.Parent(False), VeltaNoTerminalJunction)
        End Get
    End Property

    Public Property CloneFamilyVerified() As Boolean
        Get
            Return Me._CloneFamilyVerified
        End Get
        Set(ByVal value As Boolean)
            Me._CloneFamilyVerified = value
        End Set
    End Property
    Private _CloneFamilyVerified As Boolean = False

    Protected Friend _Value As String = ""

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        If Me.Parent(False) Is Nothing Then Return QueryResult
        Return Me.Parent(False).EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
    End Function

    Private Function DisplayAsHexadecimal() As String
        Dim AsHex As String = ""
        If Me.ValueType <> VeltaNoSetting.Types.Integer Then Return "#ERROR#"
        Try
            ' CInt rounds a fractional text to an integer first, and negative values come out in
            ' two's complement. For example 255 gives "ff" and -1 gives "ffffffff".
            Dim IntValue As Integer = CInt(Me.GetValue(Me.Parent(False)))
            AsHex = Convert.ToString(IntValue, 16)
        Catch ex As Exception
            AsHex = "#ERROR#"
        End Try
        Return AsHex
    End Function

    Private Function DisplayAsBinary() As String
        Dim AsBinary As String = ""
        If Me.ValueType <> VeltaNoSetting.Types.Integer Then Return "#ERROR#"
        Try
            ' The same applies here, so 5 gives "101".
            Dim IntValue As Integer = CInt(Me.GetValue(Me.Parent(False)))
            AsBinary = Convert.ToString(IntValue, 2)
        Catch ex As Exception
            AsBinary = "#ERROR#"
        End Try
        Return AsBinary
    End Function

    ''' <summary>
    ''' Swaps to the packaged definition with the same ID when one exists, and keeps the current
    ''' definition otherwise.
    ''' </summary>
    Public Sub SetReferencePackagedPropertyDefinition(ByVal PackedObjects As VeltaNoDictionary)
        Dim PropertyDefinitionID As String = Me.Definition.ID
        If PackedObjects.ContainsKey(PropertyDefinitionID) = False Then Exit Sub
        Dim PackedPropertyDefinition As VeltaNoPropertyDefinition = TryCast(PackedObjects(PropertyDefinitionID, -1), VeltaNoPropertyDefinition)
        If PackedPropertyDefinition Is Nothing Then Exit Sub
        Me._PropertyDefinition = PackedPropertyDefinition
    End Sub

    ''' <summary>
    ''' Resets the value of the pproperty both as a kernel property and as a work ID property.
    ''' </summary>
    Public Sub ResetValueForRenumbering(ByVal ParentObject As VeltaNoObject)
        ' Frozen work IDs keep their value. Otherwise the old ID is moved to PreviousRawValue and
        ' released in the uniqueness cache under the class numbering scope.
        Dim RootWorkObject As VeltaNoWorkObject = Me.ParentWorkObject.GetUniquenessReferenceObject()
        If Me.ParentWorkObject.WorkIDFrozen = False Then
            Me._PreviousRawValue = Me._Value
            Me._Value = ""
            If RootWorkObject IsNot Nothing Then RootWorkObject.ReplaceCashedIDValue(Me.PreviousRawValue, Me.ParentWorkObject, Me.ParentWorkObject.Class.GetNumberingFormat(Nothing, False).UniquenessScope)
        End If
    End Sub

    ''' <summary>
    ''' Collects every property under AbsoluteParent that shares this definition, including Me. A
    ''' single match means there are no siblings to join.
    ''' </summary>
    Public Overrides Sub EnforceSibblingLinks()
        If Me.IsDeleted = True Then Exit Sub
        If Me.AbsoluteParent Is Nothing Then Exit Sub
        If Me.CloneFamilyVerified = True Then Exit Sub
        Dim ElementSiblings As New VeltaNoDictionary
        For Each ChildLink As VeltaNoCompositionLink In AbsoluteParent.ChildrenLinks(False)
            Dim ChildProperty As VeltaNoProperty = TryCast(ChildLink.Child, VeltaNoProperty)
            If ChildProperty IsNot Nothing Then
                If ChildProperty.Definition Is Me.Definition Then
                    ElementSiblings.Add(ChildProperty, "")
                End If
            End If
        Next ChildLink
        If ElementSiblings.Count = 1 Then Exit Sub
        ' Each pass joins the first sibling missing from the clone family to the last family
        ' member, in both directions. The next GetClonedFamily then includes it, and the loop ends
        ' when every sibling is in the family.
        Do
            Dim ClonedFamily As Dictionary(Of String, VeltaNoBaseObject) = Me.GetClonedFamily(Nothing)
            'We have a sibling link that should exist. Lets check that it does.
            Dim SiblingNotYetAssociated As VeltaNoProperty = Nothing
            For Each Sibling In ElementSiblings.List
                Dim SiblingProperty As VeltaNoProperty = DirectCast(Sibling, VeltaNoProperty)
                If ClonedFamily.ContainsKey(SiblingProperty.ID) = False Then
                    SiblingNotYetAssociated = SiblingProperty
                    Exit For
                End If
            Next
            If SiblingNotYetAssociated Is Nothing Then Exit Do
            'Now lets look for an object that is in the family. If none of these guys are in the family, we have a problem.
            Dim SiblingAlreadyAssociated As VeltaNoProperty = TryCast(ClonedFamily.Values(ClonedFamily.Count - 1), VeltaNoProperty)
            If SiblingAlreadyAssociated Is Nothing Then Continue Do
            'Now we can create the link
            SiblingAlreadyAssociated.ClonedSiblings.Add(SiblingNotYetAssociated, "")
            SiblingNotYetAssociated.ClonedSiblings.Add(SiblingAlreadyAssociated, "")
        Loop
        ' All siblings are marked verified so that they skip this scan when their own turn comes.
        For Each ClonedSibling In ElementSiblings.List
            Dim SiblingProperty As VeltaNoProperty = DirectCast(ClonedSibling, VeltaNoProperty)
            SiblingProperty.CloneFamilyVerified = True
        Next
    End Sub

#End Region

#Region " IValue implementation "

    Public Event ValueHolderChanged(ByVal ParentObject As VeltaNoObject) Implements VeltaNoInterfaces.IVeltaNoValueHolder.ValueHolderChanged

    Public Sub Raise_ValueHolderChanged()
        RaiseEvent ValueHolderChanged(Me.Parent(False))
    End Sub

#End Region

#Region " Data Storage Implementation "

    Public Overrides Function SaveToFile(ByRef Writer As IO.BinaryWriter) As Boolean
        Dim DataSaved As Boolean = MyBase.SaveToFile(Writer)

        ' The stored definition ID is only authoritative after references are resolved, or when a
        ' context object is present. Before that, the ID read from the stream is written back
        ' unchanged.
        If Me._LoadResolved = True Or Me.ContextObject IsNot Nothing Then
            If Me._PropertyDefinition IsNot Nothing Then Writer.Write(Me._PropertyDefinition.ID) Else Writer.Write("")
        Else
            If Me._PropertyDefinitionID Is Nothing Then Me._PropertyDefinitionID = ""
            Writer.Write(Me._PropertyDefinitionID)
        End If

        ' The write order is base data, then the definition ID, then the value, and LoadFromStream
        ' must read in the same order.
        Writer.Write(Me._Value)

        Return DataSaved
    End Function

    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim BaseLoadStatus As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        Me._PropertyDefinitionID = Reader.ReadString
        Me._Value = Reader.ReadString
        Return BaseLoadStatus
    End Function

    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ByVal ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False

        'Lets start with the direct storage in the save file cases

        'First, we check if the base definition is in the loaded collection
        If LoadedVeltaNoBaseObjects.ContainsKey(Me._PropertyDefinitionID) Then Me._PropertyDefinition = DirectCast(LoadedVeltaNoBaseObjects(Me._PropertyDefinitionID, -1), VeltaNoPropertyDefinition)
        ' The definition is resolved from the loaded objects first, then from the environment. An
        ' ID that cannot be resolved marks the property deleted. A blank ID leaves it undeleted
        ' but corrupted, with no definition.
        If Me._PropertyDefinition Is Nothing And CurrentEnvironment IsNot Nothing Then Me._PropertyDefinition = CurrentEnvironment.GetEnvironmentElementByID(Me._PropertyDefinitionID)
        If Me._PropertyDefinition Is Nothing And Me._PropertyDefinitionID <> "" Then Me.IsDeleted = True 'Case when the property is no longer defined in the environment
        Me._PropertyDefinitionID = Nothing

        Return True
    End Function

    Public Overrides Function CompareWith(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        If Not MyBase.CompareWith(SourceObject) Then Return False

        Dim CompareObject As VeltaNoProperty = TryCast(SourceObject, VeltaNoProperty)
        If CompareObject._Value <> Me._Value Then Return False
        ' Definitions are compared by reference, not by ID.
        If Not CompareObject._PropertyDefinition Is Me._PropertyDefinition Then Return False

        Return True
    End Function

    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)

        'Exactly the same as for loads. Might be confusing but it works this way.
        If ForSaveOrCopy = True Then
            'This is for saves
            If Me._PropertyDefinition IsNot Nothing Then ObjectSnapShot.Add(Me._PropertyDefinition.ID) Else ObjectSnapShot.Add("")
        Else
            'This is for loads
            ObjectSnapShot.Add(Me._PropertyDefinition)
        End If
        ObjectSnapShot.Add(Me._Value)

        Return ObjectSnapShot
    End Function

    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim BaseSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)

        If ForLoadOrCopy = True Then
            Dim PropertyDefinitionID As String = CStr(ObjectSnapShot.ReadItem)
            ' A blank ID leaves the current definition untouched. A non-blank ID needs
            ' CurrentEnvironment to be supplied.
            If PropertyDefinitionID.Trim <> "" Then Me._PropertyDefinition = DirectCast(CurrentEnvironment.GetEnvironmentElementByID(PropertyDefinitionID), VeltaNoPropertyDefinition)
        Else
            Me._PropertyDefinition = DirectCast(ObjectSnapShot.ReadItem, VeltaNoPropertyDefinition)
        End If
        Me._Value = CStr(ObjectSnapShot.ReadItem)

        Return BaseSnapShot
    End Function

    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' Deleting a property only clears its value, skipping uniqueness control; the property
        ' object itself stays. Read-only properties are left untouched.
        If Me.ReadOnly Then Exit Sub
        Dim RefreshedProperty As VeltaNoProperty = DirectCast(Me.RefreshObject(), VeltaNoProperty)
        If RefreshedProperty Is Nothing Then Exit Sub
        RefreshedProperty.SetValue(Me.Parent(False), "", True, False)
    End Sub

    Public Sub DeleteProperty()
        Me.IsDeleted = True
    End Sub

    Public Overrides Function GetDisplayedColumnNames(Optional ByVal ColumnNamesSoFar As List(Of String) = Nothing) As List(Of String)
        If ColumnNamesSoFar Is Nothing Then ColumnNamesSoFar = New List(Of String)
        ColumnNamesSoFar.Add("Name")
        ColumnNamesSoFar.Add("Value")
        ColumnNamesSoFar.Add("Description")
        ColumnNamesSoFar.Add("Type")
        ColumnNamesSoFar.Add("Displayed")
        ColumnNamesSoFar.Add("Read Only")
        ColumnNamesSoFar.Add("Component Property")
        ColumnNamesSoFar.Add("Catalogue Property")
        ColumnNamesSoFar.Add("Default value")
        Return ColumnNamesSoFar
    End Function

    Private Sub ResetValue(ByVal NewQueryResult As VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoValueHolder.ResetValue
        Me.Raise_ValueHolderChanged()
        If Me.ParentGraphicalElement IsNot Nothing Then
            Me.ParentGraphicalElement.ResetGraphicalCashes(False, Nothing)
        End If
    End Sub

    Protected Function ProcessQueriesForValue(ByVal Value As String) As String
        Dim ProcessedValue As String
        ' The results are walked backwards so removing them does not skip entries. Each old result
        ' is detached with Remove() before the list is refilled.
        For QueryIndex As Integer = Me.QueryResults.Count - 1 To 0 Step -1
            Dim ExistingQueryResult As VeltaNoQueryResult = Me.QueryResults(QueryIndex)
            ExistingQueryResult.Remove()
            Me.QueryResults.Remove(ExistingQueryResult)
        Next
        ProcessedValue = ""
        Me.QueryResults.AddRange(VeltaNoSetting.SharedProcessQueriesForValue(Me, Value, ProcessedValue, False))
        Return ProcessedValue
    End Function

    ''' <summary>
    ''' Null is rejected, while blank is always accepted, so several objects may share an empty ID.
    ''' Only the work ID property of a class with ControlUniqueness is checked against other
    ''' objects.
    ''' </summary>
    Protected Function UniquenessControl(ByVal NewValue As String, Optional ByVal DisplayMessage As Boolean = True) As Boolean
        If NewValue Is Nothing Then Return False
        If NewValue.Trim = "" Then Return True
        If Me.ParentWorkObject Is Nothing Then Return False
        If Me.Definition IsNot Me.ParentWorkObject.WorkIDProperty Then Return True
        If Not Me.ParentWorkObject.Class.ControlUniqueness Then Return True
        Dim WorkObject As VeltaNoWorkObject = DirectCast(Me.Parent(False), VeltaNoWorkObject)
        If WorkObject Is Nothing Then Return True
        Dim NumberingFormat As VeltaNoNumberingFormat = Nothing
        Dim IDValues As Dictionary(Of String, VeltaNoWorkObject)
        If NumberingFormat Is Nothing Then NumberingFormat = WorkObject.Class.GetNumberingFormat(Nothing, False)
        If NumberingFormat Is Nothing Then Return True
        ' Global scope checks IDs against the root work object's cache, and Local scope against
        ' the parent's cache. Any other scope does no check.
        Select Case NumberingFormat.UniquenessScope
            Case VeltaNoNumberingFormat.UniquenessScopes.Global
                If Me.RootWorkObject Is Nothing Then
                    Session.ShowMessage("Can't renumber when root object is not a work object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End If
                IDValues = WorkObject.RootWorkObject.CashedGlobalSubObjectsIDValues(WorkObject, Nothing)
            Case VeltaNoNumberingFormat.UniquenessScopes.Local
                IDValues = WorkObject.Parent(False).CashedLocalSubObjectsIDValues(WorkObject, Nothing)
            Case Else
                IDValues = Nothing
        End Select
        If IDValues Is Nothing Then Return True
        If Me.Definition Is WorkObject.WorkIDProperty Then
            If IDValues.ContainsKey(NewValue) Then
                If DisplayMessage Then
                    Dim Choices As New List(Of String) From {"Navigate to", "Overwrite", "Cancel"}
                    Dim Answer As String = Session.ShowMessage("'" & NewValue & "' is already assigned to an existing object.", Choices, MessageBoxIcon.Exclamation)
                    Select Case Answer
                        Case "Navigate to"
                            Dim ExistingObject As VeltaNoWorkObject = IDValues(NewValue)
                            If ExistingObject.NavigationObjects.Count > 0 Then
                                ExistingObject.Navigate(Nothing)
                            Else
                                ExistingObject.Explore("")
                            End If
                        ' The previous owner is cleared before this property takes the value, then
                        ' renumbered. The method still returns False, so the caller's SetValue
                        ' stops without writing again.
                        Case "Overwrite"
                            Dim PreviousOwner As VeltaNoWorkObject = IDValues(NewValue)
                            PreviousOwner.WorkIDProperty.SetValue(PreviousOwner, "", True, False)
                            Me.SetValue(Me.Parent(False), NewValue, True, False)
                            Dim NewNumber As String = PreviousOwner.Renumber(Nothing, Nothing)
                            If NewNumber.Trim <> "" Then Session.ShowMessage("The item previously numbered '" & NewValue & "' was renumbered '" & NewNumber & "'.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Case "Cancel"
                    End Select
                End If
                Return False
            End If
        End If
        Return True
    End Function

    Private Sub VerifyInitialisedValue()
        Select Case Me.ValueType
            Case VeltaNoSetting.Types.Color
                ' A colour property with no default gets an opaque mid-grey, stored as its ARGB
                ' integer text.
                If Me._Value.Trim = "" Then Me._Value = Drawing.Color.FromArgb(255, 78, 78, 78).ToArgb.ToString
        End Select
    End Sub


    Public Overrides Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        If Not MyBase.ReadBasicValuesFromObject(SourceObject) Then Return False
        Dim PropertySource As VeltaNoProperty = DirectCast(SourceObject, VeltaNoProperty)
        Me._Value = PropertySource._Value
        Return True
    End Function


    Public Overrides Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary, ByVal SourceObject As VeltaNoBaseObject, ByVal CopiedSourceObject As VeltaNoObject, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, ByVal ExternalObjectsCollection As VeltaNoDictionary, ByVal WithOptions As Boolean) As Boolean
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then Return False

        Dim PropertySource As VeltaNoProperty = DirectCast(SourceObject, VeltaNoProperty)

        Me._PropertyDefinition = PropertySource._PropertyDefinition
        If Me._PropertyDefinition IsNot Nothing Then
            If Me._PropertyDefinition.PropertyType = VeltaNoSetting.Types.VeltaNoObject Then
                If Me._Value.Trim <> "" Then
                    'Reference situation
                    Dim ClonedReferenceObject As VeltaNoObject = Session.GetObjectByHierarchicalPath(Me._Value)
                    If ClonedReferenceObject IsNot Nothing Then
                        'The source element has been copied to the target
                        If CopiedObjectsCollection.ContainsKeyAsID(ClonedReferenceObject.ID) Then
                            Dim ClonedTargetObject As VeltaNoObject = TryCast(CopiedObjectsCollection.Item(ClonedReferenceObject.ID), VeltaNoObject)
                            If ClonedTargetObject IsNot Nothing Then Me._Value = ClonedTargetObject.HierarchicalPathByString
                        End If
                    End If
                End If
            End If
        End If

        ' ConnectedSideA and ConnectedSideB hold comma-separated IDs, and these are remapped to
        ' the IDs of the copies. This is skipped while terminal junctions are being stacked.
        If Not VeltaNoTerminalJunction.StackingOperationInProcess Then
            If PropertySource.Name = "ConnectedSideA" OrElse PropertySource.Name = "ConnectedSideB" Then
                'If the property is a connectivity information for a terminal junction
                'We need to list the corresponding ID's in the terminal junctions.
                'This is because stackup inherits from the cloning process
                'Correspondance is established thanks to CopiedObjectsCollection which lists those ID's.
                Me._Value = GetCorrespondingConnectivityInfoForTerminalJunction(Me._Value, CopiedObjectsCollection)
            End If
        End If
        Return True
    End Function

    Private Function GetCorrespondingConnectivityInfoForTerminalJunction(ByVal StoredConnectivityInfo As String, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary) As String
        Dim CorrespondingConnectivity As String = ""
        Try
            ' Blank and "#NOTCONNECTED#" pass through unchanged. IDs with no copy are dropped, so
            ' "A,B" where only A was copied, as X, becomes "X". Any exception yields "".
            If StoredConnectivityInfo.Trim = "" Or StoredConnectivityInfo = "#NOTCONNECTED#" Then Return StoredConnectivityInfo
            Dim StoredIDs() As String = StoredConnectivityInfo.Split(","c)
            For Each StoredID As String In StoredIDs
                Dim BaseObject As VeltaNoBaseObject = CopiedObjectsCollection.Item(StoredID)
                If BaseObject Is Nothing Then Continue For
                If CorrespondingConnectivity.Trim <> "" Then CorrespondingConnectivity &= ","
                CorrespondingConnectivity &= BaseObject.ID
            Next
        Catch ex As Exception
            CorrespondingConnectivity = ""
            Return CorrespondingConnectivity
        End Try
        Return CorrespondingConnectivity
    End Function

    ''' <summary>
    ''' Sharing the common ID and linking both ways puts the catalogue item property in this
    ''' property's clone family.
    ''' </summary>
    Public Sub MakeClonedSibblingsCatalogueItemProperty(ByVal CatalogueItemProperty As VeltaNoProperty)
        CatalogueItemProperty._CommonID = Me._CommonID
        CatalogueItemProperty.ClonedSiblings.Add(Me, "")
        Me.ClonedSiblings.Add(CatalogueItemProperty, "")
    End Sub

    ''' <summary>
    ''' Siblings that are not Editable under revision lock keep their old value.
    ''' </summary>
    Private Sub SpreadValueOnClonedSibblings(ByVal Value As String)
        For Each ClonedSibling As KeyValuePair(Of String, VeltaNoBaseObject) In Me.GetClonedFamily(Nothing)
            Dim ClonedBaseObject As VeltaNoBaseObject = ClonedSibling.Value
            If ClonedBaseObject Is Me Then Continue For
            'We do not update the object if it's revision lock status is at anything but editable
            If ClonedBaseObject.IsObjectRevisionLocked(Nothing, False) = RevisionLockStatuses.Editable Then
                Dim ClonedProperty As VeltaNoProperty = DirectCast(ClonedBaseObject, VeltaNoProperty)
                ClonedProperty.SpreadValueOnThisCloneSibbling(Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the raw value directly, with no normalisation, uniqueness check or change event, but
    ''' an undo entry is still saved.
    ''' </summary>
    Private Sub SpreadValueOnThisCloneSibbling(ByVal Value As String)
        Me.SaveObjectForUndo(False)
        Me._PreviousRawValue = Me._Value
        Me._Value = Value
    End Sub

#End Region

#Region " Ribbon UI Task Implementation "

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        Dim BaseRibbonTemplate As VeltaNoMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        If UIMenuAndRibbonTemplate Is Nothing Then
            BaseRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Else
            BaseRibbonTemplate = UIMenuAndRibbonTemplate
        End If
        Dim EnclosingElement As VeltaNoTextObject = TryCast(Me.Parent(False), VeltaNoTextObject)
        If EnclosingElement IsNot Nothing Then
            ' A text object parent adds its ribbon items before the base items are added on top.
            BaseRibbonTemplate = EnclosingElement.GetRibbonTemplate(BaseRibbonTemplate)
        End If
        'I also want the parent's template to be displayed.
        BaseRibbonTemplate = MyBase.GetRibbonTemplate(BaseRibbonTemplate)
        Return BaseRibbonTemplate
    End Function


#End Region

#Region " Object hold reset "


    Public Overrides Function UpdateInCashes(ByVal ParentObject As VeltaNoObject) As VeltaNoBaseObject
        Dim UpdatedObject As VeltaNoBaseObject = MyBase.UpdateInCashes(ParentObject)
        Dim UpdatedProperty As VeltaNoProperty = DirectCast(UpdatedObject, VeltaNoProperty)
        ' ParentObject must be a VeltaNoWorkObject, because the cast throws for any other type.
        Dim ParentWorkObject_ As VeltaNoWorkObject = DirectCast(ParentObject, VeltaNoWorkObject)
        ParentWorkObject_.UpdateCashedProperty(Me.Definition)
        Return UpdatedObject
    End Function
#End Region

#Region " Drawing value specialisations and utilities "

    ''' <summary>
    ''' This is to take away troubles from the language settings.
    ''' Using different language settings might mean taking some measurements values with a "." instead of a "," for decimal separator.
    ''' Having an "Input string was not in a correct format" error is not that clear.
    ''' Using this function, we ensure that irrespective of the language settings, we can still use the float operators.
    ''' Note that this function assumes decimals will always be displayed in form |x.x| and not |x,x| for example.
    ''' </summary>
    ''' <param name="Value">The string value to process.</param>
    ''' <returns>A float formed string value with correct formating whatever the original language setting.</returns>
    ''' <remarks>Add further decimal separators to the conversion table for further language compatibility.</remarks>
    Public Shared Function GetRegionalisedDecimalValue(ByVal Value As String) As String
        Dim RegionalisedValue As String = ""
        RegionalisedValue = Value.Replace(".", ",")
        RegionalisedValue = RegionalisedValue.Replace(",", ".") 'We set "." as the standard decimal separator.
        RegionalisedValue = RegionalisedValue.Replace(".", Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        Return RegionalisedValue
    End Function

    ''' <summary>
    ''' Checks is the passed path corresponds to a valid an readable image file
    ''' </summary>
    ''' <param name="FilePath">The filepath to check</param>
    ''' <returns>True if this is an image file (or if the file path is empty). False in all other cases</returns>
    Public Shared Function IsImageFile(ByVal FilePath As String, Optional ByVal DisplayMessage As Boolean = True) As Boolean
        ' An empty path counts as valid. The bitmap is disposed at once so the file is not kept
        ' open, and any load failure returns False.
        If FilePath.Trim = "" Then Return True
        Try
            Using SampleBitmap As New Drawing.Bitmap(FilePath)

            End Using
        Catch
            If DisplayMessage = True Then
                ' The prompt variables are cleared so that only FilePath fills the message
                ' template.
                VeltaNoGlobalStuff.Session.Prompts.Variables.Clear()
                VeltaNoGlobalStuff.Session.Prompts.Variables.Add("FilePath", FilePath)
                VeltaNoGlobalStuff.Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoProperty_ValueHolderChanged"))
            End If
            Return False
        End Try
        Return True
    End Function
#End Region

#Region " General Class implementation "

    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = TryCast(ObjectToPasteOn, VeltaNoInterfaces.IVeltaNoValueHolder)
        If ValueHolder IsNot Nothing Then Return AllowAsChildStatuses.Allow
        Return AllowAsChildStatuses.Disallow
    End Function


#End Region

#Region "Recalculation process"
    Public Sub TransferRawValue(ByVal RawValue As String)
        ' Sets the raw value with no undo entry, uniqueness check, normalisation or event.
        Me._Value = RawValue
    End Sub
#End Region

#Region "Cashing techniques"

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Forces CorrespondsTo to re-read its link on next access.
        Me._CorrespondsToCashed = False
        Return True
    End Function

#End Region

#Region "Value management"

    Public Overridable Function GetValue(ByVal Parent As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String Implements VeltaNoInterfaces.IVeltaNoValueHolder.GetValue
        Select Case Me.ValueType
            Case VeltaNoSetting.Types.VeltaNoObject, VeltaNoSetting.Types.LibraryObject
                ' A linked reference returns the target's path as cached on the last CorrespondsTo
                ' read, so it follows the target's current position rather than the stored text.
                If Me.CorrespondsTo IsNot Nothing Then Return Me._CashedHierarchicalPath
                Return Me._Value
        End Select

        Dim ValueToReturn As String = ""
        Select Case ProcessQuery
            Case True
                ValueToReturn = VeltaNoSetting.GetFullyNormalisedFileValue(Me, EvaluateExpression(ProcessQueriesForValue(Me._Value), Me.ValueType))
                ' The previous interpreted value only changes on the query-processing path.
                If ValueToReturn <> PreviousInterpretedValue Then Me._PreviousInterpretedValue = ValueToReturn
            Case Else
                ValueToReturn = Me._Value
        End Select

        Select Case Me.ValueType
            Case VeltaNoSetting.Types.Measurement, VeltaNoSetting.Types.Area, VeltaNoSetting.Types.Volume
                ' Only measurements, areas and volumes are converted to the current culture's
                ' decimal separator, and only when the result is then numeric.
                If IsNumeric(GetRegionalisedDecimalValue(ValueToReturn)) Then ValueToReturn = GetRegionalisedDecimalValue(ValueToReturn)
        End Select

        Return ValueToReturn
    End Function


    Public Overridable Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As VeltaNoInterfaces.IVeltaNoValueHolder Implements VeltaNoInterfaces.IVeltaNoValueHolder.SetValue
        'Saves the object in the undo stack
        Me.SaveObjectForUndo(False)

        ' The undo snapshot is taken before the equality test, so an unchanged value still pushes
        ' an undo entry. A linked reference is not held in _Value, so it never counts as unchanged.
        If Me._Value = Value AndAlso Me.CorrespondsTo Is Nothing Then Return Me

        Dim ConfigurationTools As VeltaNoConfigurationTools = Me.RootObject.ConfigurationTools(Nothing, False)
        ' Locked revisions reject the change silently and return Me, except while
        ' VeltaNoObject.IsUpgrading is set.
        If Me.IsObjectRevisionLocked(ConfigurationTools, False) = RevisionLockStatuses.Locked And Not VeltaNoObject.IsUpgrading Then Return Me

        'If uniqueness is not present on the value after change, value is not changed.
        If Not SkipUniquenessControl Then
            ' A False result can also mean the "Overwrite" choice already stored the value through
            ' a nested SetValue call, so returning here must not undo anything.
            If Not Me.UniquenessControl(Value, DisplayUniquenessControlMessage) Then Return Me
        End If
        ' The old value is kept so that the ID repository can release it through
        ' ReplaceCashedIDValue below.
        Me._PreviousRawValue = Me._Value

        Dim ConfigurablePropertyToModify As VeltaNoProperty = Nothing
        ' Configurable properties change only the editable object for the current configuration.
        ' The other branch also pushes the raw value to every editable clone sibling when the
        ' editable object is not Me.
        If Me.IsConfigurable = True Then
            ConfigurablePropertyToModify = DirectCast(Me.GetEditableObject(ConfigurationTools, False), VeltaNoProperty)
        Else
            Dim ReturnObject As Boolean = True
            'This is a property for which all clones should receive the same modifications.
            ConfigurablePropertyToModify = DirectCast(Me.GetEditableObject(ConfigurationTools, ReturnObject), VeltaNoProperty)
            If ConfigurablePropertyToModify IsNot Me Then Me.SpreadValueOnClonedSibblings(Value)
        End If

        If ConfigurablePropertyToModify Is Me Then
            Select Case Me.ValueType
                Case VeltaNoSetting.Types.VeltaNoObject, VeltaNoSetting.Types.LibraryObject
                    Me.SetVeltaNoObjectValue(Value)
                Case Else
                    Me._Value = VeltaNoSetting.NormalisedFileValue(Me, Value)
            End Select
        Else
            ' The nested call runs uniqueness control again on the editable object, always with
            ' the message shown.
            If ConfigurablePropertyToModify IsNot Nothing Then ConfigurablePropertyToModify.SetValue(ParentObject, Value, True, False)
        End If

        'This is done to register in the repository the fact that we have consummed the ID value
        If ConfigurablePropertyToModify.IsWorkIDProperty(ConfigurablePropertyToModify.ParentWorkObject) = True And Me.FromRenumberingProcess = False Then
            Dim UniquenessReferenceObject As VeltaNoWorkObject = ConfigurablePropertyToModify.ParentWorkObject.GetUniquenessReferenceObject
            If UniquenessReferenceObject IsNot Nothing Then UniquenessReferenceObject.ReplaceCashedIDValue(ConfigurablePropertyToModify.PreviousRawValue, ConfigurablePropertyToModify.ParentWorkObject, ConfigurablePropertyToModify.ParentWorkObject.Class.GetNumberingFormat(Nothing, False).UniquenessScope)
            ConfigurablePropertyToModify.ParentWorkObject.StoredOrderNumber = ""
            ' This tests Me._Value, not the editable object's value. A blank ID unfreezes
            ' numbering on the owning work object.
            If Me._Value.Trim = "" Then ConfigurablePropertyToModify.ParentWorkObject.WorkIDFrozen = False
        End If

        ' Cache updates and change events are suppressed while a structure renumbering runs.
        If RenumberingStructreInProcess = False Then
            Me.UpdateInCashes(ParentObject)
            'This is done to make sure that all work properties are refreshed in the case of a renumber (a single value change can result in multiple values changing ...)
            If ParentObject IsNot Nothing Then ParentObject.RaiseEvent_ObjectValueChanged(Me)
            'This event is raised to ensure graphical management of property changes.
            'This is required because values holder changeds are not saved for undo as it is deemed that this is done by the eventual parent object.
            'Which in the case of graphical elements, shared property values holders of other elements through links, and it up to the object to pass on
            'the changes to the others when needed.
            'needed for text objects towards graphical elements to transmit the change
            Me.Raise_ValueHolderChanged()
        End If
        ' The returned object is the one actually changed, which may not be Me. Callers that
        ' continue editing should use it.
        Return ConfigurablePropertyToModify
    End Function

#End Region

#Region " Object creation "

    ''' <summary>
    ''' Creates a property object of the correct type for the passed argument.
    ''' </summary>
    ''' <param name="ParentWorkObject">Parent Work object</param>
    ''' <param name="PropertyDefinition">The property definition</param>
    ''' <remarks>Please note that this factory function DOES NOT ADD the created property
    ''' to the list of parent object. This has to be done at in the calling code.</remarks>
    Public Shared Function CreateProperty(ByVal ParentWorkObject As VeltaNoWorkObject, ByVal PropertyDefinition As VeltaNoPropertyDefinition) As VeltaNoProperty
        ' The property subtype follows the parent kind, checked in order: option, revision, stored
        ' configuration, then plain property.
        Dim ParentOption As VeltaNoOption = TryCast(ParentWorkObject, VeltaNoOption)
        Dim ParentRevision As VeltaNoRevision = TryCast(ParentWorkObject, VeltaNoRevision)
        Dim ParentConfiguration As VeltaNoStoredConfiguration = TryCast(ParentWorkObject, VeltaNoStoredConfiguration)
        Select Case True
            Case ParentOption IsNot Nothing
                Return New VeltaNoOptionProperty(ParentOption, PropertyDefinition, False, False, False)
            Case ParentRevision IsNot Nothing
                Return New VeltaNoRevisionProperty(ParentRevision, PropertyDefinition, False, False, False)
            Case ParentConfiguration IsNot Nothing
                Return New VeltaNoStoredConfigurationProperty(ParentConfiguration, PropertyDefinition, False, False, False)
            Case Else
                Return New VeltaNoProperty(ParentWorkObject, PropertyDefinition, False, False, False, "", False)
        End Select
    End Function

#End Region

#Region "Object deletion"

    Public Overrides Function ShouldBeSaved() As Boolean
        ' Properties with clone siblings, no definition, a value differing from a non-null
        ' default, or a CorrespondsTo link are written. Other properties are recreated from their
        ' definition.
        If Me.ClonedSiblings.Count > 0 Then Return True

        If Me.Definition Is Nothing Then Return True 'Case of a corrupted property
        'Checking if the value is with default value and can be saved.
        If Me.Definition IsNot Nothing Then
            If Me.Definition.PropertyDefaultValue IsNot Nothing AndAlso Me._Value <> Me.Definition.PropertyDefaultValue Then Return True
        End If

        'If the property corresponds to another element, needs to be written to file as well.
        If Me.CorrespondsTo IsNot Nothing Then Return True

        'In this level of hierarchy, other links are automatically managed by the recreation
        'of objects (hierarchical property, for example)
        Return False
    End Function

    Public Sub RemoveFromObjectsToSave()
        ' Every composition link to a parent is dropped from the load as well as the property
        ' itself.
        For Each ParentComposition As VeltaNoCompositionLink In Me._Parents.List
            ParentComposition.DeleteFromLoad()
        Next
        Me.DeleteFromLoad()
    End Sub

#End Region

#Region "Calculation specific functionality"
    ''' <summary>
    ''' Evaluate a mathematical of string expression
    ''' </summary>
    ''' <param name="SourceValue">An expression of "=1+5*3". A string that does not start with "="is returns as is</param>
    ''' <returns>The value as x if the expression starts with "=" an is evaluable, the expression itself if it cannot be evaluated.</returns>
    Public Shared Function EvaluateExpression(ByVal SourceValue As String, ByVal ValueType As VeltaNoSetting.Types) As String
        If SourceValue.Trim = "" Then Return SourceValue
        'To allow expressions to work across the world, if a "," is included in the value to calculate,
        'it is matched to a "." (all calculations are treated with "." as decimal separators.)
        If SourceValue.Substring(0, 1) <> "=" Then Return SourceValue
        Dim Result As String = ""
        Try
            ' The calculation runs on a DataTable shared by every instance, with an empty filter.
            ' Commas become dots first, so "=1,5*2" computes as 1.5*2 = 3. If the expression
            ' cannot be computed, the whole source including "=" is returned.
            Result = CalculationTable.Compute(SourceValue.Substring(1).Replace(",", "."), "").ToString
        Catch ex As Exception
            Result = SourceValue
        End Try
        Return Result
    End Function

#End Region

    ''' <summary>
    ''' Returns true if there are any invalid characters in the given string. False otherwise.
    ''' </summary>
    ''' <param name="SourceValue">Value to test for invalid characters</param>
    ''' <param name="ShowMessage">A boolean indicating if the message should be displayed or not</param>
    ''' <param name="PropertyName">The name of the property isn which the value is controlled. If set to "", the message is displayed for file saves</param>
    ''' <returns>True if there are invalid characters in the passed string</returns>
    ''' <remarks>It should be interesting to enhance this code with character set dependencies which may allow to verify
    ''' the comaptibility of the property value with the codepage for the specific value rather than the application as a whole.</remarks>
    Public Shared Function HasInvalidCharacters(ByVal SourceValue As String, Optional ByVal ShowMessage As Boolean = True, Optional ByVal PropertyName As String = "") As Boolean
        Dim InvalidCharacterPresent As Boolean = False
        Dim InvalidChars() As Char = Path.GetInvalidFileNameChars
        ' ReDim Preserve to the old Length grows the array by exactly one slot, which receives "."
        ' so dots are rejected along with the file-name characters.
        ReDim Preserve InvalidChars(InvalidChars.Length) 'To add the dot to the chars not allowed in valye
        InvalidChars(InvalidChars.Length - 1) = "."c
        For Each InvalidChar In InvalidChars
            If SourceValue.Contains(CStr(InvalidChar)) Then
                InvalidCharacterPresent = True
                Exit For
            End If
        Next
        If InvalidCharacterPresent = True Then
            If ShowMessage Then
                Dim InvChar As String = ""
                For MyInt As Integer = 0 To InvalidChars.Count - 1
                    Dim CurrentChar As Char = InvalidChars(MyInt)
                    ' Control characters are still rejected but left out of the message because
                    ' they cannot be displayed.
                    If Char.IsControl(CurrentChar) = True Then Continue For
                    InvChar &= CurrentChar
                    If MyInt < InvalidChars.Count - 1 Then InvChar &= ", "
                Next
                Dim Message As String = ""
                Select Case True
                    Case PropertyName.Trim = ""
                        Message = "You can not use characters such as:<br><br>" & InvChar
                    Case Else
                        Message = "You can not use characters such as:<br><br>" & InvChar & "<br><br>in the value you enter in the " & PropertyName & " property."
                End Select
                VeltaNoGlobalStuff.Session.ShowMessage(Message, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return True
        End If
        Return False
    End Function


    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        MyBase.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        'All work objects that contain this property are reset so that they may be revalidated.
        For Each ParentCompositionLink As VeltaNoCompositionLink In Me._Parents.List
            Dim ParentGraphicalElement_ As VeltaNoGraphicalElement = TryCast(ParentCompositionLink(False), VeltaNoGraphicalElement)
            If ParentGraphicalElement_ IsNot Nothing Then
                'In case of shared values, we change the owner graphical element validation status so that
                'it may be rediscovered in the path as shared values can be shared by multiple elements
                '(a graphical element and it's text, for example. Or a terminal symbol and it's junctions).
                Dim OwnerParentGraphicalElement As VeltaNoGraphicalElement = ParentGraphicalElement_.UnvalidatedTopLevelParentGraphicalElement
                OwnerParentGraphicalElement.ResetValidationStatus(ResetObjectsSoFar, Nothing)
            End If
        Next
    End Sub

#Region "Utilities"

    ''' <summary>
    ''' This method is used when resetting property values after a "save to file" or "save to catalogue".
    ''' The property can't be a uniqueness property and must be dealt with carefully when on the move to
    ''' the destination environment of the target file.
    ''' </summary>
    ''' <param name="Value">The value to force in the property</param>
    Public Sub ForceValue(ByVal Value As String)
        ' Same as TransferRawValue: the value is set directly and every SetValue rule is bypassed.
        Me._Value = Value
    End Sub

#End Region

    ''' <summary>
    ''' To ensure nothing goes wrong with the revisionlock reset process and the value holder.
    ''' </summary>
    Private Sub VeltaNoProperty_ValueHolderChanged(ByVal ParentObject As VeltaNoObject) Handles Me.ValueHolderChanged
        ' Temporary properties with no definition or no parent are ignored.
        If Me.Definition Is Nothing Then Exit Sub
        If Me.Parent(False) Is Nothing Then Exit Sub 'When system is initalising, temporary properties are created to get information. These properties have no parents.
        If Me.ValueType = VeltaNoSetting.Types.Image Then
            ' During a catalogue transfer the image value is left as it is and no image change is
            ' raised.
            If CataloguePropertyTransfertInProcess = False Then
                ' A readable image is copied into the environment and its normalised path is
                ' stored. An unreadable one clears the value, and ImageChanged is raised in both
                ' cases. Writing _Value directly avoids raising this event again.
                If IsImageFile(Me.GetValue(Me.Parent(False)), True) Then
                    Dim NormalisedPath As String = Me.Environment(True).GetFullyNormalisedImagedPath(Me.GetValue(Me.Parent(False)))
                    'Do I want to copy the file here ? I think I do. It really does not take that much time
                    NormalisedPath = Me.Environment(True).CopyImageFileToEnvironment(NormalisedPath)
                    If NormalisedPath IsNot Nothing Then Me._Value = NormalisedPath
                Else
                    Me._Value = ""
                End If
                Me.Parent(False).Raise_ImageChanged()
            End If
        End If
    End Sub

End Class
