''' <summary>
''' Holds a string value for a property under an option, built from a property definition. The full
''' constructor gives the object fresh IDs, attaches it to the parent option and sets system
''' settings before reading the definition. A missing definition sets the creation-error flag and
''' stops, leaving the object attached but with no value or undo snapshot. Otherwise the object
''' joins the current revision of the root's configuration, takes the definition's default, saves an
''' undo snapshot and, unless FromDerivedClass is set, announces the child to the parent. SetValue
''' returns early on an unchanged value or a failed UniquenessControl. It then saves for undo and
''' either sets the value itself or forwards the write to the object from GetEditableObject, raising
''' change events afterwards.
''' </summary>
Public Class VeltaNoOptionProperty
    Inherits VeltaNoProperty

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)


    End Sub

    Public Sub New(ByVal Parent As VeltaNoOption, PropertyDefinition As VeltaNoPropertyDefinition, Optional ByVal IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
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
        AssignToCurrentRev(Parent.RootObject.ConfigurationTools(Nothing, False))
        _Value = Definition.PropertyDefaultValue(False)
        SaveObjectForUndo(True)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    Public Overrides ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return False
        End Get
    End Property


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

        If Not SkipUniquenessControl Then
            If Not UniquenessControl(Value, DisplayUniquenessControlMessage) Then Return Me
        End If
        'Update currentRevision
        SaveObjectForUndo(False)

        'Affecting the new value to the current instance
        Dim OBJ As VeltaNoProperty = Me.GetEditableObject(ConfigurationTools(Me, False), True)
        If OBJ Is Me Then _Value = Value Else OBJ?.SetValue(ParentObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        Raise_ValueHolderChanged()
        If Parent(False) IsNot Nothing Then Parent(False).RaiseEvent_ObjectValueChanged(Me)

        Return OBJ
    End Function

End Class
