Partial Public Class VeltaNoSetting

    ''' <summary>
    ''' Indexing a setting with one Boolean reads or writes its value, as Value(ProcessQuery).
    ''' </summary>
    Default Public Shadows Property DefaultIndexer(ByVal ProcessQuery As Boolean) As String
        Get
            Return Value(ProcessQuery)
        End Get
        Set(ByVal NewValue As String)
            Value(ProcessQuery) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' The setting's processed value, readable and writable under the name ToString.
    ''' </summary>
    Public Shadows Property ToString As String
        Get
            Return Value(True)
        End Get
        Set(ByVal NewValue As String)
            Value(True) = NewValue
        End Set
    End Property

End Class
