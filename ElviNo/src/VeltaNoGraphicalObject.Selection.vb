''' <summary>
''' Selection by area and format painting, which every kind of graphical object implements for
''' its own geometry and properties.
''' </summary>
Partial Public MustInherit Class VeltaNoGraphicalObject

    ''' <summary>
    ''' Tests the object against SelectionArea (coordinates of the context root). Objects (or
    ''' sub-objects) found inside are added to AlreadySelectedGraphicalContexts.
    ''' </summary>
    Public MustOverride Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults

    ''' <summary>
    ''' Applies the format (colours, line style, font...) of SourceGraphicalObject to this object.
    ''' </summary>
    Public MustOverride Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)

    ''' <summary>
    ''' Objects the clipboard copies along with this one (for example the terminal of a terminal
    ''' symbol). A plain graphical object needs none.
    ''' </summary>
    Public Overridable Function GetSecondaryObjectsToCopy() As VeltaNoDictionary
        Return New VeltaNoDictionary
    End Function

End Class
