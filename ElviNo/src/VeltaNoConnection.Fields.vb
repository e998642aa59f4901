''' <summary>
''' Cached values of VeltaNoConnection read from its class properties or computed from the
''' drawing. Each is valid while its property definition (or flag) is set, and ResetCashedValues
''' clears them.
''' </summary>
Partial Public Class VeltaNoConnection

    Private _CashedHideArrow As Boolean
    Private _CashedHideCablingInfo As Boolean
    Private _CashedIsCableConnection As Boolean
    Private _CashedLineStyle As VeltaNoDrawingObject.LineStyles
    Private _CashedMinimalLenghtToShowNumber As Integer
    Private _CashedPriorityConnection As Boolean
    Private _CashedPriorityConnectionPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedShowDottedWhenExternal As Boolean
    Private _CashedTextOffSet As Integer
    Private _CashedWidth As Integer

    Private _CashedSelectionArea As Drawing2D.GraphicsPath

    Private _CashedAssociatedWires As VeltaNoDictionary
    Private _CashedLinkedWires As VeltaNoDictionary

    ''' <summary>The connections this one crosses, by distance from its position.</summary>
    Private _CrossedConnections As SortedList(Of Integer, VeltaNoConnection)
    Private _ShouldEvaluateCrossingLoopsCached As Boolean = False
    Private _CachedShouldEvaluateCrossingLoops As Boolean

End Class
