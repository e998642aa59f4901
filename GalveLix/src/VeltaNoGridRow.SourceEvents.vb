' Repaints the parent query's tree view when a VeltaNoOption source object reports changed
' children.
Imports ElviNo.VeltaNoInterfaces
Imports ElviNo

Partial Public Class VeltaNoGridRow
    Implements IVeltaNoGridRowItem, IVeltaNoMenuCaller

    Private Sub _SourceVeltaNoObject_ObjectChildrenChanged(SourceObject As VeltaNoObject) Handles _SourceVeltaNoObject.ObjectChildrenChanged

        If TypeOf (SourceVeltaNoObject) Is VeltaNoOption Then
            ' While the session suspends refresh, the change is dropped and nothing is repainted.
            If ElviNo.VeltaNoGlobalStuff.Session.SuspendRefresh Then Exit Sub
            ParentQuery.ParentTreeView.Invalidate()
        End If
    End Sub
End Class
