Partial Public Class VeltaNoWorkObject

    ''' <summary>
    ''' Indexing a work object with one Boolean gives its displayed label, as
    ''' DisplayedLabel(UseExtendedLabel).
    ''' </summary>
    Default Public Shadows ReadOnly Property DefaultIndexer(ByVal UseExtendedLabel As Boolean) As String
        Get
            Return DisplayedLabel(UseExtendedLabel)
        End Get
    End Property

End Class
