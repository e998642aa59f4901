Partial Public Class VeltaNoPLCIO

    ''' <summary>
    ''' Indexing an IO with one Boolean reads or writes its description (the IO comment), as
    ''' Description(ProcessQueries). An empty description marks an unassigned channel.
    ''' </summary>
    Default Public Shadows Property DefaultIndexer(ByVal ProcessQueries As Boolean) As String
        Get
            Return Description(ProcessQueries)
        End Get
        Set(ByVal Value As String)
            Description(ProcessQueries) = Value
        End Set
    End Property

End Class
