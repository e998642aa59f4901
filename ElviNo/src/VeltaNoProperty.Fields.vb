Partial Public Class VeltaNoProperty

    ''' <summary>ID of the property definition, kept between LoadFromStream and ProcessReferencesAfterLoad.</summary>
    Private _PropertyDefinitionID As String

End Class
