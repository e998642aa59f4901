Partial Public Class VeltaNoSequence

    ''' <summary>
    ''' What a sequence orders: composition links, general links or property definitions.
    ''' </summary>
    Public Enum Types
        CompositionLink
        GeneralLink
        PropertyDefinitions
    End Enum

End Class
