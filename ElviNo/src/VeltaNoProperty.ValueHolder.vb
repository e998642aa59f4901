''' <summary>
''' The IVeltaNoValueHolder members a property has under its own names.
''' </summary>
Partial Public Class VeltaNoProperty

    ''' <summary>
    ''' Routes to Name, whose setter in VeltaNoProperty discards the value, so the name always
    ''' follows the definition and is "" without one.
    ''' </summary>
    Private Property IVeltaNoValueHolder_Name As String Implements IVeltaNoValueHolder.Name
        Get
            Return Name
        End Get
        Set(ByVal value As String)
            Name = value
        End Set
    End Property

    ''' <summary>
    ''' ProcessQuery is passed through, but the getter ignores it and returns the definition's
    ''' stored list text, or "" without a definition; the setter does nothing.
    ''' </summary>
    Private Property IVeltaNoValueHolder_RawList(Optional ByVal ProcessQuery As Boolean = True) As String Implements IVeltaNoValueHolder.RawList
        Get
            Return RawList(ProcessQuery)
        End Get
        Set(ByVal value As String)
            RawList(ProcessQuery) = value
        End Set
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_QueryResults As List(Of VeltaNoQueryResult) Implements IVeltaNoValueHolder.QueryResults
        Get
            Return QueryResults
        End Get
    End Property

    ''' <summary>
    ''' True whenever there is no default query; otherwise the definition decides.
    ''' </summary>
    Private ReadOnly Property IVeltaNoValueHolder_ValueCanBeTypedIn As Boolean Implements IVeltaNoValueHolder.ValueCanBeTypedIn
        Get
            Return ValueCanBeTypedIn
        End Get
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_CleanName As String Implements IVeltaNoValueHolder.CleanName
        Get
            Return CleanName
        End Get
    End Property

    ''' <summary>
    ''' While this flag is set, SetValue does not register the consumed work ID through
    ''' ReplaceCashedIDValue.
    ''' </summary>
    Private Property IVeltaNoValueHolder_FromRenumberingProcess As Boolean Implements IVeltaNoValueHolder.FromRenumberingProcess
        Get
            Return FromRenumberingProcess
        End Get
        Set(ByVal value As Boolean)
            FromRenumberingProcess = value
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns True and assignments are discarded.
    ''' </summary>
    Private Property IVeltaNoValueHolder_ProcessQueries As Boolean Implements IVeltaNoValueHolder.ProcessQueries
        Get
            Return ProcessQueries
        End Get
        Set(ByVal value As Boolean)
            ProcessQueries = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this writes onto the shared definition, so every property using that definition sees
    ''' the new list type; without a definition it does nothing.
    ''' </summary>
    Private Property IVeltaNoValueHolder_ListType As VeltaNoSetting.ListTypes Implements IVeltaNoValueHolder.ListType
        Get
            Return ListType
        End Get
        Set(ByVal value As VeltaNoSetting.ListTypes)
            ListType = value
        End Set
    End Property

    ''' <summary>
    ''' Assignments are discarded; the getter gives None when there is no definition.
    ''' </summary>
    Private Property IVeltaNoValueHolder_MappingOperation As VeltaNoPropertyDefinition.MappingOperations Implements IVeltaNoValueHolder.MappingOperation
        Get
            Return MappingOperation
        End Get
        Set(ByVal value As VeltaNoPropertyDefinition.MappingOperations)
            MappingOperation = value
        End Set
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment Implements IVeltaNoValueHolder.Environment
        Get
            Return Environment(LoadIfEmpty)
        End Get
    End Property

    ''' <summary>
    ''' The check is made by the definition against the given work object, not by this property.
    ''' </summary>
    Private ReadOnly Property IVeltaNoValueHolder_IsWorkIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean Implements IVeltaNoValueHolder.IsWorkIDProperty
        Get
            Return IsWorkIDProperty(ParentWorkObject)
        End Get
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_IsCatalogueIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean Implements IVeltaNoValueHolder.IsCatalogueIDProperty
        Get
            Return IsCatalogueIDProperty(ParentWorkObject)
        End Get
    End Property

    Private Property IVeltaNoValueHolder_Displayed As Boolean Implements IVeltaNoValueHolder.Displayed
        Get
            Return Displayed
        End Get
        Set(ByVal value As Boolean)
            Displayed = value
        End Set
    End Property

    ''' <summary>
    ''' The list text of the definition as stored, queries not evaluated.
    ''' </summary>
    Public Function GetRawList() As String Implements IVeltaNoValueHolder.GetRawList
        ' Unlike the other members here, this one is public; it passes False, but the list text
        ' comes back the same either way.
        Return RawList(False)
    End Function

    ''' <summary>
    ''' A work object whose ID is frozen keeps its value; otherwise the old ID moves to
    ''' PreviousRawValue and is released in the uniqueness cache.
    ''' </summary>
    Private Sub IVeltaNoValueHolder_ResetValueForRenumbering(ByVal ParentObject As VeltaNoObject) Implements IVeltaNoValueHolder.ResetValueForRenumbering
        ResetValueForRenumbering(ParentObject)
    End Sub

    ''' <summary>
    ''' The value is read with query processing on, so "=" expressions are computed and measurement,
    ''' area and volume values use the current culture's decimal separator.
    ''' </summary>
    Private ReadOnly Property IVeltaNoValueHolder_Item(ByVal ParentObject As VeltaNoObject) As String Implements IVeltaNoValueHolder.Item
        Get
            Return GetValue(ParentObject)
        End Get
    End Property

End Class
