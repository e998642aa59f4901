Partial Public Class VeltaNoStoredOption

    ''' <summary>
    ''' Stored state of an option in a configuration ("Option status" setting). Activated is
    ''' another name of Included.
    ''' </summary>
    Public Enum OptionStatuses
        Included
        Excluded
        Activated = Included
    End Enum

End Class
