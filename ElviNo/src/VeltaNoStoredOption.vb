' Wraps one option inside a stored configuration as an included or excluded entry, keeping the
' status in the "Option status" text setting and a reference to the source VeltaNoOption. The
' creating constructor derives the status from the source option. CheckBoxValue turns the status,
' the parent option's family flag and the configuration's boolean operator into a tree icon.
' Loading reads only the option's ID, which ProcessReferencesAfterLoad must resolve afterwards,
' while cloning resolves it through the copy map; in both cases an unresolvable option marks this
' object deleted instead of failing.
Partial Public Class VeltaNoStoredOption
    Inherits VeltaNoObject

    ''' <summary>
    ''' Set by the creating constructor or by either reference-processing method; DisplayedLabel and
    ''' CheckBoxValue read it and need it set.
    ''' </summary>
    Private _ReferencedOption As VeltaNoOption
    ''' <summary>
    ''' Pending ID held between LoadFromStream and ProcessReferencesAfterLoad, which sets it back to
    ''' Nothing once used.
    ''' </summary>
    Private _ReferencedOptionID As String = ""

    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ParentStoredConfiguration As VeltaNoStoredConfiguration, SourceOption As VeltaNoOption)
        MyBase.New(ParentStoredConfiguration, True, True)
        If CreationError Then Exit Sub

        _ReferencedOption = SourceOption
        ' The first matching case wins, so an option with both an inclusion and an exclusion
        ' object is stored as included, as is a baseline option with neither.
        Select Case True
            Case SourceOption.InclusionObject Is Nothing = False
                OptionStatus = OptionStatuses.Included
            Case SourceOption.ExclusionObject Is Nothing = False
                OptionStatus = OptionStatuses.Excluded
            Case SourceOption.IsBaseLineOption
                OptionStatus = OptionStatuses.Included
            Case Else
                ' An option with no inclusion object, no exclusion object and no baseline flag
                ' gets a creation error, which makes IsValid return False.
                _CreationError = True
        End Select
    End Sub

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        AddSetting("Option status", VeltaNoSetting.Types.Text)
    End Sub

    Public ReadOnly Property ReferencedOption As VeltaNoOption
        Get
            Return _ReferencedOption
        End Get
    End Property

    Public Property OptionStatus() As OptionStatuses
        Get
            ' Any stored text other than cstIncluded, an empty value included, reads back as
            ' Excluded.
            Select Case GetSettingByName("Option status").ValueAsString()
                Case cstIncluded : Return OptionStatuses.Included
                Case Else : Return OptionStatuses.Excluded
            End Select
        End Get
        Set(ByVal value As OptionStatuses)
            Select Case value
                Case OptionStatuses.Included : GetSettingByName("Option status").ValueAsString() = cstIncluded
                Case Else : GetSettingByName("Option status").ValueAsString() = cstExcluded
            End Select
        End Set
    End Property

    Public Overrides ReadOnly Property IconImage As Image
        Get
            Return Session.SystemIcons.Item("StoredOptionSmall")
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return ReferencedOption.DisplayedLabel
        End Get
    End Property

    Public ReadOnly Property ParentStoredConfiguration As VeltaNoStoredConfiguration
        Get
            Return TryCast(Parent, VeltaNoStoredConfiguration)
        End Get
    End Property

    ''' <summary>
    ''' Under a family parent the icon is a radio button, otherwise a checkbox; excluded shows red,
    ''' and included shows green for the Inclusive operator and orange for any other. For example,
    ''' an included option in a family under a non-inclusive operator gives
    ''' RadioButtonCheckedOrange.
    ''' </summary>
    Public Overrides Function CheckBoxValue() As VeltaNoObject.CheckBoxValues
        ' A top-level option with no parent always shows a green checkbox, whatever its status.
        If ReferencedOption.ParentOption Is Nothing Then Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedGreen
        If ReferencedOption.ParentOption.IsOptionFamily Then
            If OptionStatus = OptionStatuses.Excluded Then Return VeltaNoObject.CheckBoxValues.RadioButtonExcludeRed
            Select Case ParentStoredConfiguration.BooleanOperator
                Case VeltaNoConfigurationTools.BooleanOperators.Inclusive
                    Return VeltaNoObject.CheckBoxValues.RadioButtonCheckedGreen
                Case Else
                    Return VeltaNoObject.CheckBoxValues.RadioButtonCheckedOrange
            End Select
        Else
            If OptionStatus = OptionStatuses.Excluded Then Return VeltaNoObject.CheckBoxValues.CheckBoxExcludeRed
            Select Case ParentStoredConfiguration.BooleanOperator
                Case VeltaNoConfigurationTools.BooleanOperators.Inclusive
                    Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedGreen
                Case Else
                    Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedOrange
            End Select
        End If

    End Function

    Public Overrides ReadOnly Property AllowCutCopyPaste As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Neither optional argument is used.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid(Optional ByVal FullConf As Boolean = False, Optional WithoutOverload As Boolean = False) As Boolean
        Get
            If IsDeleted = True OrElse CreationError = True Then Return False
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The option is written as an ID string after the base fields, the same order in which
    ''' LoadFromStream reads it back.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim Result As Boolean
        Result = MyBase.SaveToFile(Writer)
        ' Once references are resolved, the live option's ID is written, or an empty string when
        ' none is set; before that, the pending ID read from the file is written back unchanged.
        If _LoadResolved Or ContextObject IsNot Nothing Then
            If ReferencedOption IsNot Nothing Then Writer.Write(ReferencedOption.ID) Else Writer.Write("")
        Else
            ' BinaryWriter.Write cannot take a null string, and ProcessReferencesAfterLoad leaves
            ' the ID as Nothing.
            If _ReferencedOptionID Is Nothing Then _ReferencedOptionID = ""
            Writer.Write(_ReferencedOptionID)
        End If
        Return Result
    End Function

    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim Result As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Result = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        _ReferencedOptionID = Reader.ReadString
        Return Result
    End Function

    Public Overrides Function ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects As VeltaNoDictionary, ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As ElviNo.VeltaNoEnvironment = Nothing) As Boolean
        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False

        ' An ID missing from the loaded objects, such as an empty one, leaves the reference unset
        ' and marks this object deleted; DirectCast requires a found object to be a VeltaNoOption.
        If LoadedVeltaNoBaseObjects.ContainsKey(_ReferencedOptionID) Then
            _ReferencedOption = DirectCast(LoadedVeltaNoBaseObjects.Item(_ReferencedOptionID), VeltaNoOption)
        Else
            IsDeleted = True
        End If
        _ReferencedOptionID = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Runs on the copy with SourceObject as the original; a resolved original makes the copy point
    ''' at the copied counterpart of its option, and is marked deleted when that option was not
    ''' copied along.
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ParentLogicalPath As VeltaNoDictionary, SourceObject As VeltaNoBaseObject, CopiedSourceObject As VeltaNoObject, CopiedObjectsCollection As VeltaNoCloningDictionary, ExternalObjectsCollection As VeltaNoDictionary, WithOptions As Boolean) As Boolean
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then Return False

        'Traite les sources référencées
        With DirectCast(SourceObject, VeltaNoStoredOption)
            If _LoadResolved Or SourceObject.ContextObject IsNot Nothing Then
                If CopiedObjectsCollection.ContainsKeyAsObject(._ReferencedOption) Then
                    _ReferencedOption = DirectCast(CopiedObjectsCollection.ItemByObject(._ReferencedOption), VeltaNoOption)
                Else
                    IsDeleted = True
                End If
            Else
                ' An unresolved source only holds its pending ID, so that ID is carried over for
                ' ProcessReferencesAfterLoad to resolve later.
                _ReferencedOptionID = ._ReferencedOptionID
            End If
        End With
        Return True
    End Function
End Class
