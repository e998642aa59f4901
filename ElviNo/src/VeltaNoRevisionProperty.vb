''' <summary>
''' Holds a string value for a property under a revision, with the fixed icon "Property", its name
''' as label, and IsValid always true. Construction follows the same steps as the option property,
''' except that it does not join a configuration revision. Configuration tools come from the parent,
''' and GetEditableObject returns the object itself, so SetValue writes directly. Writes are dropped
''' while a revision whose class defines Status is Closed, unless a revision is being closed. The
''' lock status follows the parent's Closed status. A sub-instance queried without ForInstance asks
''' again with the root's configuration tools.
''' </summary>
Public Class VeltaNoRevisionProperty
    Inherits VeltaNoProperty

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)


    End Sub

    Public Sub New(ByVal Parent As VeltaNoRevision, PropertyDefinition As VeltaNoPropertyDefinition, Optional ByVal IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(New VeltaNoBlankObjectCreationFlag)

        _ObjectID = VeltaNoBaseObject.GenerateSubID()
        _CommonID = VeltaNoBaseObject.GenerateSubID()
        _ReadOnly = [ReadOnly]
        _IsSystem = IsSystem

        Parent.AddAsChild(Me, False, Nothing, Nothing)
        DefineSystemSettings()
        _PropertyDefinition = PropertyDefinition
        If _PropertyDefinition Is Nothing Then
            _CreationError = True : Exit Sub
        End If

        _Value = Definition.PropertyDefaultValue(False)
        SaveObjectForUndo(True)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub


    Public ReadOnly Property ParentRevision As VeltaNoRevision
        Get
            Return TryCast(Parent(False), VeltaNoRevision)
        End Get
    End Property

    Public Overrides ReadOnly Property [DisplayedLabel](Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    Public Overrides ReadOnly Property IconName() As String
        Get
            Return "Property"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigurationTools(Optional [InitialCallerObject] As VeltaNoBaseObject = Nothing, Optional FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If Parent(False) Is Nothing Then Return Nothing
            Return Parent(False).ConfigurationTools(Parent(False), False)
        End Get
    End Property

    Public Overrides ReadOnly Property IsValid(Optional FullConf As Boolean = False, Optional WithoutOverload As Boolean = False) As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function GetEditableObject(ContextualConfigurationTools As VeltaNoConfigurationTools, Optional RevOnly As Boolean = False) As VeltaNoObject

        Return Me

    End Function

    Public Overrides Function GetValue(ByVal Parent As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String
        Select Case ProcessQuery
            Case True
                Return ProcessQueriesForValue(_Value)
            Case False
                Return _Value
        End Select

    End Function
    Public Overrides Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As VeltaNoInterfaces.IVeltaNoValueHolder
        If _Value = Value Then Return Me

        ' This check only applies when the revision class defines Status. A closed revision
        ' silently rejects the write, unless it is being closed, so writes made during closing
        ' still go through. (Closed is the enum's 0: comparing with 0 locked the open ones.)
        If ParentRevision.Class.AllPropertyDefinitions.ContainsKey("Status") AndAlso ParentRevision.Status = VeltaNoRevision.RevisionStatus.Closed AndAlso Not VeltaNoRevision.RevisionBeingClosed Then Return Me

        'update current revision and save this for undo 
        SaveObjectForUndo(False)
        _Value = Value

        Raise_ValueHolderChanged()
        If Parent(False) IsNot Nothing Then Parent(False).RaiseEvent_ObjectValueChanged(Me)

        Return Me
    End Function

    Public Overrides Function IsObjectRevisionLocked(Optional [ContextualConfigurationTools] As VeltaNoConfigurationTools = Nothing, Optional ForInstance As Boolean = False) As RevisionLockStatuses
        Dim Rev As VeltaNoRevision = TryCast(Parent(False), VeltaNoRevision)
        If Rev Is Nothing Then Return RevisionLockStatuses.Editable

        If IsSubInstance And ForInstance = False Then
            ContextualConfigurationTools = RootObject.ConfigurationTools(Nothing, False)
            Return IsObjectRevisionLocked(ContextualConfigurationTools, True) 'Looking for the value of the instance
        Else
            If Rev.Status = VeltaNoRevision.RevisionStatus.Closed Then Return RevisionLockStatuses.Locked Else Return RevisionLockStatuses.Editable
        End If


    End Function


End Class
