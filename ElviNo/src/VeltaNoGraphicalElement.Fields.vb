''' <summary>
''' Cached values of VeltaNoGraphicalElement, cleared by ResetCashedValues and
''' ResetGraphicalCashes. The frame pens are shared by every element.
''' </summary>
Partial Public MustInherit Class VeltaNoGraphicalElement

    Private _CashedChildrenGraphicalElements As VeltaNoDictionary
    Private _CashedForcedToGrid As Boolean
    Private _CashedTopLevelParentGraphicalElement As VeltaNoGraphicalElement
    Private _CashedTopLevelParentGraphicalObject As VeltaNoGraphicalObject

    ''' <summary>Growth of the extended displayed area on each side, set by ExtendedDisplayedArea.</summary>
    Private _WidthOffSet As Integer
    Private _HeightOffSet As Integer

    Private Shared _StandardFramePen As Pen
    Private Shared _DarkModeFramePen As Pen
    Private Shared _SkipTextCreationFromTemplate As Boolean = False

End Class
