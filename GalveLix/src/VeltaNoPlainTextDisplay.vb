Imports System.Text.RegularExpressions

''' <summary>
''' Where an embedded browser renders nothing (no HTML engine, as under Mono: DocumentCompleted
''' never comes and Document stays Nothing), the message boxes show their text plain, in a label
''' that takes the browser's place. Their buttons are drawn by the forms themselves and work as
''' before.
''' </summary>
Friend NotInheritable Class VeltaNoPlainTextDisplay

    ''' <summary>
    ''' How long a message box waits for its page before it shows the plain text.
    ''' </summary>
    Public Const WaitMilliseconds As Integer = 3000

    ''' <summary>
    ''' Set once a page has not loaded in time, so that later message boxes show their text at
    ''' once instead of waiting again.
    ''' </summary>
    Public Shared Property BrowserRendersNothing As Boolean = False

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True while a box that started waiting at WaitStart should go on waiting for its page.
    ''' </summary>
    Public Shared Function KeepWaiting(ByVal DocumentLoaded As Boolean, ByVal WaitStart As Date) As Boolean
        If DocumentLoaded OrElse BrowserRendersNothing Then Return False
        Return (Date.Now - WaitStart).TotalMilliseconds <= WaitMilliseconds
    End Function

    ''' <summary>
    ''' Hides the browser and shows the text, its markup removed, in a label at its place, made on
    ''' the first call and reused after. The label wraps at the 750-pixel width the boxes allow
    ''' the browser, and takes its wrapped size (AutoSize, under Mono, gives a paragraph one line).
    ''' </summary>
    Public Shared Function Show(ByVal Browser As WebBrowser, ByVal PlainTextLabel As Label, ByVal HtmlText As String) As Label
        If PlainTextLabel Is Nothing Then
            PlainTextLabel = New Label()
            PlainTextLabel.UseMnemonic = False
            PlainTextLabel.MaximumSize = New Size(750, 0)
            PlainTextLabel.Location = Browser.Location
            PlainTextLabel.Font = New Font("Calibri", 12)
            PlainTextLabel.ForeColor = Color.FromArgb(255, 78, 78, 78)
            Browser.Parent.Controls.Add(PlainTextLabel)
            Dim BoxWindow As IntPtr = Browser.Parent.Handle ' made first: Mono reloads a browser hidden while its box has no window
            Browser.Visible = False
            BrowserRendersNothing = True
        End If
        PlainTextLabel.Text = GetPlainText(HtmlText)
        PlainTextLabel.Size = PlainTextLabel.GetPreferredSize(PlainTextLabel.MaximumSize)
        Return PlainTextLabel
    End Function

    ''' <summary>
    ''' The area SizeWindow sizes the box to: the label's own size, or the browser's while there
    ''' is no label.
    ''' </summary>
    Public Shared Function GetArea(ByVal Browser As WebBrowser, ByVal PlainTextLabel As Label) As Rectangle
        If PlainTextLabel Is Nothing Then Return New Rectangle(Point.Empty, Browser.Size)
        Return New Rectangle(Point.Empty, PlainTextLabel.Size)
    End Function

    ''' <summary>
    ''' Line breaks and the ends of paragraphs, list items and table rows become new lines, every
    ''' other tag is dropped and entities such as &amp;amp; are decoded.
    ''' </summary>
    Public Shared Function GetPlainText(ByVal HtmlText As String) As String
        If HtmlText Is Nothing Then Return ""
        Dim PlainText As String = Regex.Replace(HtmlText, "<\s*(br|/p|/li|/tr)\s*/?\s*>", vbCrLf, RegexOptions.IgnoreCase)
        PlainText = Regex.Replace(PlainText, "<[^>]*>", "")
        Return System.Net.WebUtility.HtmlDecode(PlainText).Trim()
    End Function

End Class
