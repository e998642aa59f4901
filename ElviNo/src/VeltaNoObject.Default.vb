Partial Public Class VeltaNoObject

    ''' <summary>
    ''' Indexing an object with one Boolean gives its environment, as Environment(LoadIfEmpty).
    ''' (Work objects are indexed for their label instead, see VeltaNoWorkObject.)
    ''' </summary>
    Default Public Overloads ReadOnly Property DefaultIndexer(ByVal LoadIfEmpty As Boolean) As VeltaNoEnvironment
        Get
            Return Environment(LoadIfEmpty)
        End Get
    End Property

End Class
