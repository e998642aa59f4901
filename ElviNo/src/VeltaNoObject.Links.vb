Partial Public Class VeltaNoObject

    ''' <summary>Appends Link to the children links, with an undo snapshot.</summary>
    Public Sub AddToChildrenLinks(ByVal Link As VeltaNoCompositionLink)
        AddToChildrenLinks(Link, False, Nothing)
    End Sub

    ''' <summary>Puts Link at Position (-1 appends) in the children links, with an undo snapshot.</summary>
    Public Sub AddToChildrenLinks(ByVal Link As VeltaNoCompositionLink, ByVal Position As Integer)
        AddToChildrenLinks(Link, Position, False)
    End Sub

    ''' <summary>Appends Link to the parent links, with an undo snapshot.</summary>
    Public Sub AddToParentsLinks(ByVal Link As VeltaNoCompositionLink)
        AddToParentsLinks(Link, False)
    End Sub

    ''' <summary>Puts Link at Position (-1 appends) in the parent links, with an undo snapshot.</summary>
    Public Sub AddToParentsLinks(ByVal Link As VeltaNoCompositionLink, ByVal Position As Integer)
        AddToParentsLinks(Link, Position, False)
    End Sub

End Class
