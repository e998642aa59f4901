Partial Public Class VeltaNoSession

    ''' <summary>
    ''' How cross references are shown (cstIconCrossReferenceDisplayMode, cstTextCrossReferenceDisplayMode).
    ''' </summary>
    Public Enum CrossReferenceDisplayModes
        Icon
        Text
    End Enum

End Class
