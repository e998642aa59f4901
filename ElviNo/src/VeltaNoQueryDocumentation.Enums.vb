Partial Public Class VeltaNoQueryDocumentation

    ''' <summary>
    ''' What a documented query returns. Stored in the "Result type" setting as one of the three
    ''' texts below.
    ''' </summary>
    Public Enum ResultTypes
        ListOfObjects
        TextValue
        ListOfObjectsANDTextValue
    End Enum

    Public Const cstListOfObjectsResulttype As String = "List of objects"
    Public Const cstTextValueResulttype As String = "Text value"
    Public Const cstTextValueANDListOfObjectsResulttype As String = "List of objects and text value"

End Class
