''' <summary>
''' The IVeltaNoValueHolder members a setting has under its own names.
''' </summary>
Partial Public Class VeltaNoSetting

    ''' <summary>
    ''' These members are private, so callers reach them only by treating a setting as an
    ''' IVeltaNoValueHolder. All of them forward their arguments unchanged. All but Item call the
    ''' setting's member of the same name.
    ''' </summary>
    Private Property IVeltaNoValueHolder_RawList(Optional ByVal ProcessQuery As Boolean = True) As String Implements IVeltaNoValueHolder.RawList
        Get
            Return RawList(ProcessQuery)
        End Get
        Set(ByVal value As String)
            RawList(ProcessQuery) = value
        End Set
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_ValueCanBeTypedIn As Boolean Implements IVeltaNoValueHolder.ValueCanBeTypedIn
        Get
            Return ValueCanBeTypedIn
        End Get
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_IsValueTypeNumerical As Boolean Implements IVeltaNoValueHolder.IsValueTypeNumerical
        Get
            Return IsValueTypeNumerical
        End Get
    End Property

    ''' <summary>
    ''' The setter writes straight to the setting's own ProcessQueries. A change made through the
    ''' interface is therefore seen by every other reader of the setting.
    ''' </summary>
    Private Property IVeltaNoValueHolder_ProcessQueries As Boolean Implements IVeltaNoValueHolder.ProcessQueries
        Get
            Return ProcessQueries
        End Get
        Set(ByVal value As Boolean)
            ProcessQueries = value
        End Set
    End Property

    Private Property IVeltaNoValueHolder_ListType As ListTypes Implements IVeltaNoValueHolder.ListType
        Get
            Return ListType
        End Get
        Set(ByVal value As ListTypes)
            ListType = value
        End Set
    End Property

    ''' <summary>
    ''' This member and the ones below take a parent object as a parameter and hand it on untouched,
    ''' so their result depends on the object the caller passes.
    ''' </summary>
    Private ReadOnly Property IVeltaNoValueHolder_List(ByVal ParentObject As VeltaNoObject) As List(Of String) Implements IVeltaNoValueHolder.List
        Get
            Return List(ParentObject)
        End Get
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_DisplayedValue(ByVal ParentObject As VeltaNoObject, Optional ByVal InterpretValue As Boolean = True) As String Implements IVeltaNoValueHolder.DisplayedValue
        Get
            Return DisplayedValue(ParentObject, InterpretValue)
        End Get
    End Property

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

    ''' <summary>
    ''' The interface's Item maps to GetValue, not to a member named Item. Indexing through
    ''' IVeltaNoValueHolder with a parent object returns GetValue(ParentObject).
    ''' </summary>
    Private ReadOnly Property IVeltaNoValueHolder_Item(ByVal ParentObject As VeltaNoObject) As String Implements IVeltaNoValueHolder.Item
        Get
            Return GetValue(ParentObject)
        End Get
    End Property

End Class
