''' <summary>
''' The Navigating handler the constructor adds to the browser.
''' </summary>
Partial Public Class VeltaNoVideoViewer

    ''' <summary>
    ''' The first navigation loads the video. Once it has loaded (ExternalNavigaton), a link
    ''' followed inside the page opens in the default browser and the viewer stays on the video.
    ''' </summary>
    Private Sub Browser_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs)
        If Not Me.ExternalNavigaton Then Exit Sub
        e.Cancel = True
        Try
            Process.Start(e.Url.ToString)
        Catch lException As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & vbCrLf & vbCrLf &
                                                  "Error detail: " & lException.Message,
                                                  MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
