Imports ElviNo.SkyCadInterfaces
Imports ElviNo

Partial Public Class SkyCadGridRow
    Implements ISkyCadGridRowItem, ISkyCadMenuCaller

    Private Sub _SourceSkyCadObject_ObjectChildrenChanged(SourceObject As SkyCadObject) Handles _SourceSkyCadObject.ObjectChildrenChanged

        ' Only option objects redraw the tree when their children change.
        If TypeOf (SourceSkyCadObject) Is SkyCadOption Then
            ' Skipped while the session suspends refreshes.
            If ElviNo.SkyCadGlobalStuff.Session.SuspendRefresh Then Exit Sub
            ParentQuery.ParentTreeView.Invalidate()
        End If
    End Sub
End Class
