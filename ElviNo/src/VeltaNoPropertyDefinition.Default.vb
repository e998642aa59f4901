Partial Public Class VeltaNoPropertyDefinition

    ''' <summary>
    ''' Indexing a property definition with (ProcessQuery, ReferencedParent) reads or writes its raw
    ''' list, as PropertyRawList.
    ''' </summary>
    Default Public Shadows Property DefaultIndexer(ByVal ProcessQuery As Boolean, ByVal ReferencedParent As VeltaNoObject) As String
        Get
            Return PropertyRawList(ProcessQuery, ReferencedParent)
        End Get
        Set(ByVal Value As String)
            PropertyRawList(ProcessQuery, ReferencedParent) = Value
        End Set
    End Property

End Class
