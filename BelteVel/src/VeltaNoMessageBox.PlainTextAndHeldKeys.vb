Partial Class VeltaNoMessageBox

    ''' <summary>
    ''' Set when the browser can't render the message (Mono): the text is shown in this box instead.
    ''' </summary>
    Private _PlainTextDisplay As TextBox

    ''' <summary>
    ''' True when the message is shown as plain text because the browser can't render it, so
    ''' nothing waits for its page.
    ''' </summary>
    Private Function ShowsPlainText(ByVal Message As VeltaNoMessage) As Boolean
        If CanRender(TextDisplay) Then Return False
        If _PlainTextDisplay Is Nothing Then _PlainTextDisplay = ShowInPlaceOf(TextDisplay, Message.GetText)
        Return True
    End Function

    ''' <summary>
    ''' The area the message needs: the loaded page's, or the plain text's at the message width.
    ''' </summary>
    Private Function GetMessageContentArea() As Rectangle
        If _PlainTextDisplay Is Nothing Then Return TextDisplay.Document.Body.ScrollRectangle

        Dim TextSize As Size = TextRenderer.MeasureText(_PlainTextDisplay.Text, _PlainTextDisplay.Font, New Size(CInt(MessageWidth), 0), TextFormatFlags.WordBreak)
        Return New Rectangle(0, 0, CInt(MessageWidth), TextSize.Height + _PlainTextDisplay.Font.Height)
    End Function

    ''' <summary>
    ''' Keys held down now, from this form's own key events (KeyPreview is on): the managed
    ''' stand-in for user32's GetKeyState, which exists only on Windows.
    ''' </summary>
    Private ReadOnly _HeldKeys As New HashSet(Of Keys)

    Private Sub TrackHeldKeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        _HeldKeys.Add(e.KeyCode)
    End Sub

    Private Sub TrackHeldKeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        _HeldKeys.Remove(e.KeyCode)
    End Sub

    ''' <summary>
    ''' GetKeyState's answer for a key: the high bit set while the key is held, else 0.
    ''' </summary>
    Private Function GetHeldKeyState(ByVal Key As Keys) As Integer
        Return If(_HeldKeys.Contains(Key), &HFFFF8000, 0)
    End Function

End Class
