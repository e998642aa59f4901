Partial Public Class VeltaNoPropertyDefinition

    ''' <summary>
    ''' How a property value is compared when catalogue values are mapped (the "Mapping operation"
    ''' setting holds "=", cstMappingOperationLowerThanOrEqual, ... as text).
    ''' </summary>
    Public Enum MappingOperations
        None
        Equal
        LowerThanOrEqual
        GreatherThanOrEqual
    End Enum

    ''' <summary>
    ''' Whether the catalogue value or the value set in context wins.
    ''' </summary>
    Public Enum Priorities
        Catalogue
        Context
    End Enum

End Class
