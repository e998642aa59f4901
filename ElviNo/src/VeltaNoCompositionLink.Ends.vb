Partial Public Class VeltaNoCompositionLink

    ''' <summary>
    ''' Indexing a composition link with one Boolean gives its parent end, as Parent(FullConf).
    ''' </summary>
    Default Public Overloads ReadOnly Property DefaultIndexer(ByVal FullConf As Boolean) As VeltaNoObject
        Get
            Return Parent(FullConf)
        End Get
    End Property

    ''' <summary>
    ''' The source end of the composition, that is the parent, whatever its validity.
    ''' </summary>
    Public ReadOnly Property Source As VeltaNoObject
        Get
            Return _Parent
        End Get
    End Property

    ''' <summary>
    ''' The parent end as held by the link, without the validity checks of the object's Parent.
    ''' </summary>
    Public ReadOnly Property CashedParent As VeltaNoObject
        Get
            Return _Parent
        End Get
    End Property

End Class
