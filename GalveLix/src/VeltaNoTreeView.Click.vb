''' <summary>
''' The click of the tree view, which its items wait for (MouseActions.Click): a column header is
''' selected or sorted, a query header switches between tree and grid display, a row header's
''' close button closes the options view.
''' </summary>
Partial Public Class VeltaNoTreeView

  Private Sub VeltaNoTreeView_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    If MouseOverItem IsNot Nothing Then
      Dim Location As Point = e.Location
      Location.Y += VerticalOffSet
      MouseOverItem.SubHitTest(Location, ElviNo.VeltaNoInterfaces.MouseActions.Click, e.Button)
    End If
  End Sub

End Class
