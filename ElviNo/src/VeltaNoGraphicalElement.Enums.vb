Partial Public Class VeltaNoGraphicalElement

    ''' <summary>
    ''' How positions snap while drawing or moving. The session stores the member name as text
    ''' (DefaultSnapStatus). The other names are the ones the editor uses for the same three modes.
    ''' </summary>
    Public Enum GridSnapStatuses
        None = 0
        SnapToMainGrid = 1
        SnapToSubGrid = 2
        Standard = SnapToMainGrid
        GridSnap = SnapToMainGrid
        SnapToGrid = SnapToMainGrid
        SubGridSnap = SnapToSubGrid
        SubGrid = SnapToSubGrid
        FreeDraw = None
        NoSnap = None
        Inactive = None
    End Enum

End Class
