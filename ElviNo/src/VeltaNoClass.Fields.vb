Partial Public Class VeltaNoClass

    ''' <summary>Every property definition of the class, inherited ones included, in sequence order.</summary>
    Private _CashedPropertyDefinitions As VeltaNoDictionary

End Class
