''' <summary>
''' The IVeltaNoValueHolder members a property definition has under its own names.
''' </summary>
Partial Public Class VeltaNoPropertyDefinition

    ''' <summary>
    ''' Each member below is Private and reachable only through an IVeltaNoValueHolder reference; it
    ''' forwards to the class member of the same name, so reads and writes through the interface and
    ''' through the class touch the same state.
    ''' </summary>
    Private Property IVeltaNoValueHolder_Name As String Implements IVeltaNoValueHolder.Name
        Get
            Return Name
        End Get
        Set(ByVal value As String)
            Name = value
        End Set
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_CleanName As String Implements IVeltaNoValueHolder.CleanName
        Get
            Return CleanName
        End Get
    End Property

    Private ReadOnly Property IVeltaNoValueHolder_IsValueTypeNumerical As Boolean Implements IVeltaNoValueHolder.IsValueTypeNumerical
        Get
            Return IsValueTypeNumerical
        End Get
    End Property

    ''' <summary>
    ''' The setter stores through Priority, so a value assigned via the interface is what the class
    ''' property returns afterwards.
    ''' </summary>
    Private Property IVeltaNoValueHolder_Priority As Priorities Implements IVeltaNoValueHolder.Priority
        Get
            Return Priority
        End Get
        Set(ByVal value As Priorities)
            Priority = value
        End Set
    End Property

    Private Property IVeltaNoValueHolder_MappingOperation As MappingOperations Implements IVeltaNoValueHolder.MappingOperation
        Get
            Return MappingOperation
        End Get
        Set(ByVal value As MappingOperations)
            MappingOperation = value
        End Set
    End Property

    ''' <summary>
    ''' LoadIfEmpty is passed on unchanged to Environment; this wrapper adds no loading logic of its
    ''' own.
    ''' </summary>
    Private ReadOnly Property IVeltaNoValueHolder_Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment Implements IVeltaNoValueHolder.Environment
        Get
            Return Environment(LoadIfEmpty)
        End Get
    End Property

    ''' <summary>
    ''' ParentWorkObject is forwarded as given, so the answer depends on the parent as well as on
    ''' this definition.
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

    Private ReadOnly Property IVeltaNoValueHolder_DisplayedValue(ByVal ParentObject As VeltaNoObject, Optional ByVal InterpretValue As Boolean = True) As String Implements IVeltaNoValueHolder.DisplayedValue
        Get
            Return DisplayedValue(ParentObject, InterpretValue)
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
    ''' The list text as stored, queries not evaluated.
    ''' </summary>
    Public Function GetRawList() As String Implements IVeltaNoValueHolder.GetRawList
        ' Unlike its neighbours this member is Public, so it can be called on the class directly
        ' as well as through the interface.
        Return RawList(False)
    End Function

    Private ReadOnly Property IVeltaNoValueHolder_Item(ByVal ParentObject As VeltaNoObject) As String Implements IVeltaNoValueHolder.Item
        Get
            ' Indexing through the interface returns GetValue for the parent, whereas indexing the
            ' class itself with (ProcessQuery, ReferencedParent) yields the raw list instead.
            Return GetValue(ParentObject)
        End Get
    End Property

End Class
