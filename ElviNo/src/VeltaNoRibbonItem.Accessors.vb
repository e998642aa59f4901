''' <summary>
''' The item text under the names callers read it by.
''' </summary>
Partial Public Class VeltaNoRibbonItem

    ''' <summary>
    ''' Indexing an item with one Boolean gives its text, with or without the shortcut label, as
    ''' ItemText(WithShortCutKeys).
    ''' </summary>
    Default Public ReadOnly Property DefaultText(ByVal WithShortCutKeys As Boolean) As String
        Get
            Return ItemText(WithShortCutKeys)
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return ItemText()
        End Get
    End Property

End Class
