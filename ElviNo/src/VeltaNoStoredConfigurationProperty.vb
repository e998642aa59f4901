''' <summary>
''' A property under a stored configuration that keeps its own string value in _Value. Construction
''' attaches it to the parent, sets its definition and default value, and saves it for undo. Setting
''' a value records undo before the change and then notifies value-holder listeners and the parent.
''' </summary>
Public Class VeltaNoStoredConfigurationProperty
    Inherits VeltaNoProperty

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoStoredConfiguration, ByVal PropertyDefinition As VeltaNoPropertyDefinition, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(New VeltaNoBlankObjectCreationFlag)
        _ObjectID = GenerateSubID()
        _CommonID = GenerateSubID()
        _ReadOnly = [ReadOnly]
        _IsSystem = IsSystem

        'Add as subobject
        Parent.AddAsChild(Me, True, Nothing, Nothing)

        'Assign common system settings
        DefineSystemSettings()

        'Define property definition
        _PropertyDefinition = PropertyDefinition

        ' A missing definition sets _CreationError and exits after the object has already been
        ' added to the parent, with no default value, undo save or event.
        If _PropertyDefinition Is Nothing Then
            _CreationError = True
            Exit Sub
        End If

        'Assign default value
        _Value = Definition.PropertyDefaultValue(False)

        'Save object
        SaveObjectForUndo(True)

        'Raise events
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public Overrides ReadOnly Property IsObjectTypeConfigurable() As Boolean
        Get
            ' This property type is never configurable.
            Return False
        End Get
    End Property

    Public Overrides Function GetValue(ByVal Parent As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String
        ' The Parent argument is ignored. Only ProcessQuery decides whether the stored text passes
        ' through ProcessQueriesForValue.
        Select Case ProcessQuery
            Case True
                Return ProcessQueriesForValue(_Value)
            Case Else
                Return _Value
        End Select
    End Function

    Public Overrides Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As VeltaNoInterfaces.IVeltaNoValueHolder
        ' An unchanged value returns early, with no undo entry and no events.
        If _Value = Value Then Return Me
        ' Called before the assignment, so undo captures the object as it was.
        SaveObjectForUndo(False)
        _Value = Value
        Raise_ValueHolderChanged()
        If Parent(False) IsNot Nothing Then Parent(False).RaiseEvent_ObjectValueChanged(Me)
        Return Me
    End Function

End Class
