Partial Public Class VeltaNoGraphicalElement

    ''' <summary>
    ''' Every graphical context (path from this element down) under which SubGraphicalElement is
    ''' shown inside this element, as GetGraphicalContextForObject; an element shown several times
    ''' (e.g. through layout instances) has one context per appearance.
    ''' </summary>
    Public Function GraphicalContextsForSubGraphicalElement(ByVal SubGraphicalElement As VeltaNoGraphicalElement) As List(Of VeltaNoDictionary)
        Return GetGraphicalContextForObject(SubGraphicalElement)
    End Function

End Class
