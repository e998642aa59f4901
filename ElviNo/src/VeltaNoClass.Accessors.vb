''' <summary>
''' Other names under which callers read the class's property definitions. They all return what
''' the default property GetPropertyDefinitionByName returns.
''' </summary>
Partial Public Class VeltaNoClass

    ''' <summary>
    ''' None of these accessors adds logic of its own, so any change to the lookup belongs in
    ''' GetPropertyDefinitionByName.
    ''' </summary>
    Public ReadOnly Property Item(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Get
            ' Both arguments pass through unchanged, and leaving out the flag searches inherited
            ' definitions too, because it defaults to True.
            Return GetPropertyDefinitionByName(Name, IncludeInheritedProperties)
        End Get
    End Property

    Public ReadOnly Property PropertyDefinition(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Get
            Return GetPropertyDefinitionByName(Name, IncludeInheritedProperties)
        End Get
    End Property

    Public ReadOnly Property PropertyDefinitionByName(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Get
            Return GetPropertyDefinitionByName(Name, IncludeInheritedProperties)
        End Get
    End Property

    Public ReadOnly Property ItemByName(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Get
            Return GetPropertyDefinitionByName(Name, IncludeInheritedProperties)
        End Get
    End Property

    ''' <summary>
    ''' This is the only accessor written as a function, but it takes the same arguments and does
    ''' the same lookup.
    ''' </summary>
    Public Function GetVeltaNoPropertyByName(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Return GetPropertyDefinitionByName(Name, IncludeInheritedProperties)
    End Function

    ''' <summary>
    ''' This does one lookup by name, like the others, and returns a single definition, not a
    ''' collection.
    ''' </summary>
    Public ReadOnly Property AlreadyFoundAllPropertyDefinitions(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Get
            Return GetPropertyDefinitionByName(Name, IncludeInheritedProperties)
        End Get
    End Property

End Class
