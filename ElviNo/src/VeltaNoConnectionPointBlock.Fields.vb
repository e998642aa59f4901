Partial Public Class VeltaNoConnectionPointBlock

    ''' <summary>The connection points among the children; Nothing until listed.</summary>
    Private _CashedConnectionPoints As VeltaNoDictionary

End Class
