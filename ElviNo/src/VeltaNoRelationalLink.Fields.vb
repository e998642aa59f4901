''' <summary>
''' The ends of the link, their deepest shared ancestor and the cardinality rule; SaveToFile and
''' LoadFromStream keep them as IDs until ProcessReferencesAfterLoad.
''' </summary>
Partial Public Class VeltaNoRelationalLink

    Private _Source As VeltaNoObject
    Private _Destination As VeltaNoObject
    Private _CommonParent As VeltaNoObject
    Private _CardinalityRule As VeltaNoCardinalityRule

End Class
