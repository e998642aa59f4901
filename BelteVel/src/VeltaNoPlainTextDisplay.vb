Imports System.Text.RegularExpressions

''' <summary>
''' Under Mono the WebBrowser control has no browser engine: it shows nothing, its Document stays
''' Nothing and DocumentCompleted never fires (its ActiveXInstance throws NotSupportedException).
''' The forms that show HTML in one then show the text plainly, in a read-only text box in the
''' browser's place.
''' </summary>
Friend Module VeltaNoPlainTextDisplay

    Friend Function CanRender(ByVal Browser As WebBrowser) As Boolean
        Try
            Dim Engine As Object = Browser.ActiveXInstance
            Return True
        Catch ex As NotSupportedException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hides the browser and puts the text box in its place; the box keeps the browser's size.
    ''' </summary>
    Friend Function ShowInPlaceOf(ByVal Browser As WebBrowser, ByVal Html As String) As TextBox
        Dim PlainText As New TextBox With {.Multiline = True, .ReadOnly = True, .TabStop = False,
                                           .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None,
                                           .BackColor = Browser.Parent.BackColor, .Font = New Font("Calibri", 12),
                                           .Location = Browser.Location, .Size = Browser.Size, .Anchor = Browser.Anchor,
                                           .Text = GetPlainText(Html)}
        AddHandler Browser.SizeChanged, Sub() PlainText.Size = Browser.Size
        Browser.Parent.Controls.Add(PlainText)
        Browser.Visible = False
        Return PlainText
    End Function

    ''' <summary>
    ''' The text of the HTML as a browser lays it out: white space collapsed, a line break for each
    ''' br and a blank line after each paragraph or heading, tags dropped, entities decoded.
    ''' </summary>
    Friend Function GetPlainText(ByVal Html As String) As String
        Dim Text As String = Regex.Replace(Html, "\s+", " ")
        Text = Regex.Replace(Text, "<\s*br\s*/?\s*>", vbCrLf, RegexOptions.IgnoreCase)
        Text = Regex.Replace(Text, "<\s*/\s*(p|h\d|li|tr)\s*>", vbCrLf & vbCrLf, RegexOptions.IgnoreCase)
        Text = Regex.Replace(Text, "<[^>]*>", "")
        Text = Regex.Replace(Text, " *\r\n *", vbCrLf)
        Return Net.WebUtility.HtmlDecode(Text).Trim
    End Function

End Module
