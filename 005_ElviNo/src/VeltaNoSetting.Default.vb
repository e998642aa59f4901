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

End Class
