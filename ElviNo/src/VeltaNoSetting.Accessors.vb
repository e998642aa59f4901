''' <summary>
''' Other names under which callers read and write a setting's value. They all go through
''' Value(ProcessQuery).
''' </summary>
Partial Public Class VeltaNoSetting

    ''' <summary>
    ''' ProcessQueries defaults to True, so ValueString with no argument gives the same text as
    ''' StringValue, Data and CurrentValue.
    ''' </summary>
    Public Property ValueString(Optional ByVal ProcessQueries As Boolean = True) As String
        Get
            Return Value(ProcessQueries)
        End Get
        Set(ByVal NewValue As String)
            ' The setter passes on the same flag as the getter, so ValueString(False) = x writes
            ' exactly as Value(False) = x does.
            Value(ProcessQueries) = NewValue
        End Set
    End Property

    Public Property SettingValue(Optional ByVal ProcessQuery As Boolean = True) As String
        Get
            Return Value(ProcessQuery)
        End Get
        Set(ByVal NewValue As String)
            Value(ProcessQuery) = NewValue
        End Set
    End Property

    Public Property Text(Optional ByVal ProcessQuery As Boolean = True) As String
        Get
            Return Value(ProcessQuery)
        End Get
        Set(ByVal NewValue As String)
            Value(ProcessQuery) = NewValue
        End Set
    End Property

    Public Property ValueAsString(Optional ByVal ProcessQuery As Boolean = True) As String
        Get
            Return Value(ProcessQuery)
        End Get
        Set(ByVal NewValue As String)
            Value(ProcessQuery) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' Unlike the indexed aliases above, this property and the two after it always pass True. A
    ''' value with ProcessQuery False can only be read or written through an indexed alias or Value
    ''' itself.
    ''' </summary>
    Public Property StringValue As String
        Get
            Return Value(True)
        End Get
        Set(ByVal NewValue As String)
            Value(True) = NewValue
        End Set
    End Property

    Public Property Data As String
        Get
            Return Value(True)
        End Get
        Set(ByVal NewValue As String)
            Value(True) = NewValue
        End Set
    End Property

    Public Property CurrentValue As String
        Get
            Return Value(True)
        End Get
        Set(ByVal NewValue As String)
            Value(True) = NewValue
        End Set
    End Property

End Class
