Partial Public Class VeltaNoObject

    ''' <summary>
    ''' The composition links to the parents of the object (none for a root object). This is the
    ''' live collection, filled through AddToParentsLinks and LinkToParentLink.
    ''' </summary>
    Public ReadOnly Property Parents As VeltaNoDictionary
        Get
            Return _Parents
        End Get
    End Property

    ''' <summary>
    ''' The environment whose folders store the object's file, and whose time machine archives the
    ''' previous version of that file before it is overwritten.
    ''' </summary>
    Public ReadOnly Property StorageRoot As VeltaNoEnvironment
        Get
            Return Environment(True)
        End Get
    End Property

End Class
