Partial Public Class VeltaNoEquipotential

    ''' <summary>The connections of the net, in graphical order; Nothing until computed.</summary>
    Private _CashedAssociatedConnections As VeltaNoDictionary

End Class
