Partial Public Class VeltaNoRelationalLink

    ''' <summary>
    ''' True for a link of its own, False for a sub-contextual link (one created in the context of
    ''' another link, which lists it in its SubContextualLinks). A copy without options clones only
    ''' the parent links.
    ''' </summary>
    Public Function IsParentLink() As Boolean
        Return _ContextualLink Is Nothing
    End Function

End Class
