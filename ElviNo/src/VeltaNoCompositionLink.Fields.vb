''' <summary>
''' The two ends of the link. While a file is loaded the ends are kept as IDs (and their index in
''' the ends' link lists) until ProcessReferencesAfterLoad turns them into references.
''' </summary>
Partial Public Class VeltaNoCompositionLink

    Private _Parent As VeltaNoObject
    Private _Child As VeltaNoObject
    Private _ParentID As String
    Private _ChildID As String
    Private _ParentDictionaryindex As Integer
    Private _ChildDictionaryIndex As Integer

End Class
