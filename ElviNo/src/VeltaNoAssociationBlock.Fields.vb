Partial Public Class VeltaNoAssociationBlock

    ''' <summary>The work object the block represents; Nothing until read from the links.</summary>
    Private _RepresentedWorkObject As VeltaNoWorkObject

End Class
