' Hosts an embedded WebBrowser that loads licence and server pages and reads the answer from a
' meta element named application-name, turning its data attributes into a VeltaNoViewState or a
' server status. Public calls either navigate the form's own viewer and pump the message loop
' until the DocumentCompleted handler raises a flag, or fetch the reply through
' VeltaNoConfirmRequestThread and parse its text with GetHtmlDocFromString. When no answer is
' found the form is shown modally for the user to log in; a timer then watches a tokens element
' and hides the form, which ends ShowDialog and lets the caller re-read the page. Shared state
' includes the completion and user-closed flags, MetaFound, and the 8 second limit that most of
' the waits apply.
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports System.Windows.Forms.WebBrowserDocumentCompletedEventArgs
Imports System.Runtime.Remoting.Messaging
Imports System.Windows.Forms


Public Class RalraRiaForm

#Region "Private members"
    Private _CurrentView As VeltaNoView
    Private _DocumentCompleted As Boolean = False
    Private _UserClosedWindow As Boolean = False
    ''' <summary>
    ''' Starts at -1 and is only overwritten by the DocumentCompleted handler when a page carries
    ''' the application-name meta.
    ''' </summary>
    Private _ViewLevel As Integer = -1
    ''' <summary>
    ''' Shared by every instance of the form; the property below reads and writes it under a lock on
    ''' the form instance.
    ''' </summary>
    Public Shared _StreamWebResponse As Stream = Nothing
    ''' <summary>
    ''' Reset and set by both meta parsers, so it always describes the most recent document parsed
    ''' by either of them.
    ''' </summary>
    Private _MetaFound As Boolean = False
    Private _QueryingIEVersion As Boolean = False
    Private _NoRefresh As Boolean
#End Region

#Region "Constructors"
    Public Sub New(ByVal CurrentView As VeltaNoView)
        InitializeComponent()
        _CurrentView = CurrentView
        ' The constructor fixes the window as a topmost, taskbar-visible dialog before any page is
        ' loaded.
        MyBase.Icon = My.Resources.VeltaNoLogoIconFilled
        MyBase.ShowInTaskbar = True
        MyBase.TopMost = True
        MyBase.Height = 800

        ' Runs before any WebBrowser is created by this form, so the emulation value it writes is
        ' in place for the first navigation.
        SetIEEmulationMode()
        ' The token check runs once a second, but only after the form has been shown.
        DocumentContentChangeVerifyTimer.Interval = 1000
    End Sub

#End Region

#Region "Properties"
    Private ReadOnly Property CurrentView As VeltaNoView
        Get
            Return _CurrentView
        End Get
    End Property

    Private Property DocumentCompleted As Boolean
        Get
            Return _DocumentCompleted
        End Get
        Set(ByVal value As Boolean)
            _DocumentCompleted = value
        End Set
    End Property

    Private Property UserClosedWindow As Boolean
        Get
            Return _UserClosedWindow
        End Get
        Set(ByVal value As Boolean)
            _UserClosedWindow = value
        End Set
    End Property

    Private Property ViewLevel As Integer
        Get
            Return _ViewLevel
        End Get
        Set(ByVal value As Integer)
            _ViewLevel = value
        End Set
    End Property

    Public Property MetaFound As Boolean
        Get
            Return _MetaFound
        End Get
        Set(ByVal value As Boolean)
            _MetaFound = value
        End Set
    End Property
    Public Property StreamWebResponse As Stream
        Get
            SyncLock Me
                Return _StreamWebResponse
            End SyncLock
        End Get
        Set(ByVal value As Stream)
            SyncLock Me
                _StreamWebResponse = value
            End SyncLock

        End Set
    End Property

    ''' <summary>
    ''' Compared against TotalSeconds in the wait loops, so the limit is 8 seconds from the recorded
    ''' start time.
    ''' </summary>
    Private ReadOnly Property TimeOutTreshhold As Integer
        Get
            Return 8
        End Get
    End Property

    Private Property QueryingIEVersion As Boolean
        Get
            Return _QueryingIEVersion
        End Get
        Set(ByVal value As Boolean)
            _QueryingIEVersion = value
        End Set
    End Property

#Region "Document Content verification"
    Private WithEvents _DocumentContentChangeVerifyTimer As New Timer
    Private ReadOnly Property DocumentContentChangeVerifyTimer As Timer
        Get
            Return _DocumentContentChangeVerifyTimer
        End Get
    End Property

    ''' <summary>
    ''' Last InnerText seen in the tokens element; used only to log a change once rather than on
    ''' every tick.
    ''' </summary>
    Private _PreviousTokenDivValue As String = ""
    Private Property PreviousTokenDivValue As String
        Get
            Return _PreviousTokenDivValue
        End Get
        Set(value As String)
            _PreviousTokenDivValue = value
        End Set
    End Property
#End Region
    Private _RefreshingViewer As Boolean = False
    Private Property RefreshingViewer As Boolean
        Get
            Return Me._RefreshingViewer
        End Get
        Set(value As Boolean)
            Me._RefreshingViewer = value
        End Set
    End Property

    Private WithEvents _SkViewer As WebBrowser
    Private ReadOnly Property SkViewer As WebBrowser
        Get
            Return _SkViewer
        End Get
    End Property
#End Region

#Region "Public method"

    Public Function AttemptView(ByVal SkURL As String) As VeltaNoViewState
        Dim ReturnState As VeltaNoViewState = Nothing

        ' A fresh viewer also resets DocumentCompleted, so the wait below cannot end on a flag
        ' left over from an earlier page.
        InitialiseSkViewer()
        SkViewer.Navigate(SkURL)
        SkViewer.Refresh(WebBrowserRefreshOption.Completely)
        UserClosedWindow = False
        ' UserClosedWindow is cleared here so that a close from an earlier dialog does not stop
        ' the login loop below.
        Dim RequestStarted As Date = Now()

        ' Busy-waits while letting the message loop run, since DocumentCompleted is only set from
        ' the viewer's event on this thread; it ends on completion or after 8 seconds.
        While True
            Application.DoEvents()
            If DocumentCompleted OrElse (Now() - RequestStarted).TotalSeconds > TimeOutTreshhold Then Exit While
        End While
        'A browser that can't parse a page (Mono) never completes: the answer is read from the server's reply text,
        'and the login window, which would show nothing, isn't shown
        Dim ReplyDocument As Object = If(DocumentCompleted, Nothing, GetHtmlDocFromString(GetReplyText(SkURL)))


        ' Prefers the viewer's own document and falls back to the parsed reply. A level of -1
        ' shows the form modally; when the form is hidden or closed, the same document is read
        ' again. The loop ends once the level changes, the user closed the window, or the reply is
        ' only a text document that cannot be logged into.
        While True
            ReturnState = GetViewLevel(If(SkViewer.Document, ReplyDocument))
            If ReturnState.ViewLevel = -1 And Not (UserClosedWindow Or TypeOf ReplyDocument Is VeltaNoHtmlTextDocument) Then
                Me.ShowDialog()
            Else
                Exit While
            End If
        End While
        Return ReturnState
    End Function

    Public Function GetConfirmRequest(ByVal SkURL As String) As VeltaNoViewState
        Dim ReturnState As VeltaNoViewState = Nothing

        ' The request thread object already holds the server's reply stream when its constructor
        ' returns, which is why the stream is tested at once.
        CurrentView.WebRequestThread = New VeltaNoConfirmRequestThread(SkURL, "", CurrentView)

        If CurrentView.WebRequestThread.StreamWebResponse Is Nothing Then
            'No server response
            If CurrentView.LogEnabled Then CurrentView.LogInfo("Confirm request received", "*** EMPTY RESPONSE FROM SERVER ***")
            ' Both branches return Nothing; the timed-out branch also clears WebRequestThread and
            ' logs the timeout.
            If CurrentView.WebRequestThread.TimedOut Then
                CurrentView.LogInfo("GetConfirmRequest", "Request timed out")
                CurrentView.WebRequestThread = Nothing
                Return ReturnState
            Else
                Return Nothing
            End If
        End If

        Dim reader As New IO.StreamReader(CurrentView.WebRequestThread.StreamWebResponse)
        Dim ResponseStr = reader.ReadToEnd()

        'Provider the response text to a HTMLDocument
        Dim ResponseHTML As Object = GetHtmlDocFromString(ResponseStr)
        ' The timer starts after the reply is parsed. The limit is checked only after each modal
        ' login dialog returns, so a stuck -1 level shows the dialog until 8 seconds have passed,
        ' then falls back to a default state built from an empty string.
        Dim RequestStarted As Date = Now()
        While True
            ReturnState = GetViewLevel(ResponseHTML)
            If ReturnState.ViewLevel = -1 And Not (UserClosedWindow Or TypeOf ResponseHTML Is VeltaNoHtmlTextDocument) Then
                If CurrentView.LogEnabled Then CurrentView.LogInfo("Confim failed", "Initial 'Confirm' failed and login window will display.")
                Me.ShowDialog()
            Else
                Exit While
            End If
            'Time out mechanism
            If (Now() - RequestStarted).TotalSeconds > TimeOutTreshhold Then
                ReturnState = New VeltaNoViewState("")
                MessageBox.Show("Licence confirm request timed out!" + Chr(13) + Chr(10) + "Licence defaulted to 'Standard'", "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit While
            End If
        End While

        CurrentView.WebRequestThread = Nothing
        Return ReturnState
    End Function

    Public Function GetDisconnectRequest(ByVal SkURL As String) As VeltaNoViewState
        Dim ReturnState As VeltaNoViewState = Nothing
        Try
            ' Passes Nothing for the view, unlike the confirm request, so the request thread gets
            ' no view object to report to.
            Dim ConfirmThread = New VeltaNoConfirmRequestThread(SkURL, "", Nothing)

            If ConfirmThread.StreamWebResponse Is Nothing Then
                'No server response
                If CurrentView.LogEnabled Then CurrentView.LogInfo("Disconnect request received", "*** EMPTY RESPONSE FROM SERVER ***")
                Return Nothing
            End If

            Dim reader As New IO.StreamReader(ConfirmThread.StreamWebResponse)
            Dim ResponseStr = reader.ReadToEnd()
            Dim ResponseHTML As Object = GetHtmlDocFromString(ResponseStr)


            Dim RequestStarted As Date = Now()
            ' A level of -1 ends the loop at once. Any other level keeps re-reading the same
            ' document until the 8 second limit, after which the default state is returned with
            ' the timeout message.
            While True
                ReturnState = GetViewLevel(ResponseHTML)
                If ReturnState.ViewLevel = -1 Then
                    Exit While
                End If
                'Time out mechanism
                If (Now() - RequestStarted).TotalSeconds > TimeOutTreshhold Then
                    ReturnState = New VeltaNoViewState("")
                    MessageBox.Show("Licence confirm request timed out!" + Chr(13) + Chr(10) + "Licence defaulted to 'Standard'", "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit While
                End If
            End While
        Catch ex As Exception
            Return Nothing
        End Try

        Return ReturnState

    End Function

    Public Function CloseView(ByVal SkURL As String) As VeltaNoViewState
        Dim ReturnState As VeltaNoViewState = Nothing
        ' A login error already recorded on the view short-circuits the request and returns that
        ' same state.
        If CurrentView.LatestViewState.LogginError = True Then
            Return CurrentView.LatestViewState
        End If

        ' Unlike the other requests this one is a plain synchronous WebRequest, so a network error
        ' is thrown to the caller.
        Dim Request As WebRequest = WebRequest.Create(SkURL)
        Dim Response As WebResponse = Request.GetResponse()
        Dim DataStream = Response.GetResponseStream()
        Dim reader As New StreamReader(DataStream)

        Dim ResponseStr = reader.ReadToEnd()
        Dim ResponseeHTML As Object = GetHtmlDocFromString(ResponseStr)
        ' The wait ends either when the viewer has flagged a completed page or when the reply was
        ' parsed into the plain-text fallback document.
        While True
            Application.DoEvents()
            If DocumentCompleted OrElse TypeOf ResponseeHTML Is VeltaNoHtmlTextDocument Then Exit While
        End While
        ReturnState = GetViewLevel(ResponseeHTML)
        Return ReturnState
    End Function


    Public Function GetServerStatusRequest(ByVal SkURL As String) As VeltaNoView.ServerStatuses
        Dim ReturnValue As VeltaNoView.ServerStatuses = VeltaNoView.ServerStatuses.Undefined


        Dim ConfirmThread As New VeltaNoConfirmRequestThread(SkURL, "", Nothing)

        If ConfirmThread.StreamWebResponse Is Nothing Then
            'No server response
            If CurrentView.LogEnabled Then CurrentView.LogInfo("Server status answer received", "*** EMPTY RESPONSE FROM SERVER ***")
            Return VeltaNoView.ServerStatuses.Undefined
        Else
            Dim Reader As New IO.StreamReader(ConfirmThread.StreamWebResponse)
            Dim ResponseStr = Reader.ReadToEnd()
            If CurrentView.LogEnabled Then CurrentView.LogInfo("Server status answer received", ResponseStr)

            'Provider the response text to a HTMLDocument
            Dim ResponseHTML As Object = GetHtmlDocFromString(ResponseStr)
            Dim RequestStarted As Date = Now()

            ' The document is fixed, so Undefined here means no application-name meta was found;
            ' after 8 seconds that is reported as ServerDown.
            While True
                ReturnValue = GetServerStatusAnswer(ResponseHTML)
                If ReturnValue <> VeltaNoView.ServerStatuses.Undefined Then Exit While
                'Time out mechanism
                If (Now() - RequestStarted).TotalSeconds > TimeOutTreshhold Then
                    ReturnValue = VeltaNoView.ServerStatuses.ServerDown
                    Exit While
                End If
            End While
        End If
        Return ReturnValue
    End Function

    Public Sub QueryCurrentIEVersion(ByVal URL As String)

        ' This flag makes the DocumentCompleted handler only mark completion, skipping licence
        ' parsing and resizing for this page.
        QueryingIEVersion = True
        If SkViewer Is Nothing Then InitialiseSkViewer()
        If SkViewer Is Nothing Then Exit Sub

        SkViewer.Navigate(URL)
        SkViewer.Refresh(WebBrowserRefreshOption.Completely)

        ' No time limit applies here, so the method waits until the viewer completes the page.
        While True
            Application.DoEvents()
            If DocumentCompleted Then Exit While
        End While
        If Not Me.Visible Then
            Me.ShowDialog()
            ' QueryingIEVersion is cleared only on the path that shows the dialog.
            QueryingIEVersion = False
        End If
    End Sub
#End Region

#Region "Private methods"

    ''' <summary>
    ''' Document is typed Object, so every member call below is late-bound and works with either an
    ''' HtmlDocument or a VeltaNoHtmlTextDocument, as long as it exposes GetElementsByTagName and
    ''' the element members used.
    ''' </summary>
    Private Function GetViewLevel(ByVal Document As Object) As VeltaNoViewState
        If CurrentView.LatestViewState IsNot Nothing _
            AndAlso CurrentView.LatestViewState.LogginError = True Then

            Return CurrentView.LatestViewState
        End If

        ' Defaults used when no application-name meta exists: the licence stays "-1", the other
        ' fields stay empty, and the signature stays unverified.
        Dim _License As String = "-1"
        Dim _Token As String = ""
        Dim _Zip As String = ""
        Dim _ChallengeSignature As String = ""
        Dim _UserName As String = ""
        Dim _UserEmail As String = ""
        Dim _UserFirstName As String = ""
        Dim _UserLastName As String = ""
        Dim _CommunityCatalogueLicense As String = ""
        Dim _LicenseId As String = ""

        Dim Metas As Object = Document.GetElementsByTagName("meta")
        MetaFound = False
        Dim VeltaNoMetaFoundValue As String = ""
        ' Only the first meta whose name is application-name, in any letter case, is read; later
        ' ones are ignored.
        For Each Element As Object In Metas
            VeltaNoMetaFoundValue = Element.OuterHtml

            If Element.GetAttribute("name") IsNot Nothing _
                    And Element.GetAttribute("name").Length <> 0 Then

                If Element.GetAttribute("name").ToLower.Equals("application-name") Then
                    _Token = Element.GetAttribute("data-token")
                    _License = Element.GetAttribute("data-license")
                    _ChallengeSignature = Element.GetAttribute("data-challenge-sig")
                    _UserName = Element.GetAttribute("Username")
                    _UserEmail = Element.GetAttribute("UserEmail")
                    _UserFirstName = Element.GetAttribute("UserFirstName")
                    _UserLastName = Element.GetAttribute("UserLastName")
                    _CommunityCatalogueLicense = Element.GetAttribute("CommunityCatalogueLicense")
                    _LicenseId = Element.GetAttribute("data-license-id")

                    MetaFound = True

                    If CurrentView.LogEnabled Then CurrentView.LogInfo("HTML Element content", VeltaNoMetaFoundValue)
                    Exit For
                End If
            End If
        Next

        ' A matching meta with an empty licence or token is treated as no answer: MetaFound is
        ' cleared, the view is asked to run its sub-view check, and Nothing is returned.
        If MetaFound _
            And (_License = "" Or _Token = "") Then
            MetaFound = False
            CurrentView.SubViewCheck()
            Return Nothing
        End If

        Dim IsValidSignature As Boolean = False
        If MetaFound = True Then
            IsValidSignature = CurrentView.VerifyServerSignature(_ChallengeSignature)
        End If

        ' CInt parses the licence text, so a licence such as "2" becomes 2 and the "-1" default
        ' becomes -1.
        Return New VeltaNoViewState(_Token, CInt(_License), IsValidSignature, _UserName, _UserEmail, _UserFirstName, _UserLastName, _CommunityCatalogueLicense, _LicenseId)
    End Function

    ''' <summary>
    ''' Maps the data-check attribute of the application-name meta: " ok " trims and upper-cases to
    ''' "OK" and gives ServerOK, any other value gives LicenceControlDown, and a page without the
    ''' meta gives Undefined.
    ''' </summary>
    Private Function GetServerStatusAnswer(ByVal Document As Object) As VeltaNoView.ServerStatuses
        Dim Metas As Object = Document.GetElementsByTagName("meta")
        Dim DataCheckValue As String = ""

        MetaFound = False
        For Each Element As Object In Metas
            Dim VeltaNoMetaFound As String = Element.GetAttribute("name")

            If Element.GetAttribute("name") IsNot Nothing _
                    And Element.GetAttribute("name").Length <> 0 Then

                If Element.GetAttribute("name").ToLower.Equals("application-name") Then
                    DataCheckValue = Element.GetAttribute("data-check")
                    MetaFound = True
                    Exit For
                End If
            End If
        Next
        If MetaFound Then
            If DataCheckValue.Trim.ToUpper = "OK" Then
                Return VeltaNoView.ServerStatuses.ServerOK
            Else
                Return VeltaNoView.ServerStatuses.LicenceControlDown
            End If
        Else
            Return VeltaNoView.ServerStatuses.Undefined
        End If

    End Function

    Private Sub SetDimensions()
        Dim ContentRect As Rectangle = SkViewer.Document.Body.ScrollRectangle
        Dim ContentSize As New Size(ContentRect.Width, ContentRect.Height)

        Me.AutoSize = False
        SkViewer.ScrollBarsEnabled = True
        Me.Height = 200
        Me.Width = 520
    End Sub


    ''' <summary>
    ''' Parses reply text through a hidden WebBrowser. When that browser produces no Document, the
    ''' raw text is wrapped in VeltaNoHtmlTextDocument, which callers detect with TypeOf to skip the
    ''' login dialog and end their waits.
    ''' </summary>
    Private Function GetHtmlDocFromString(ByVal InputString As String) As Object


        Dim wb As New WebBrowser
        wb.ScriptErrorsSuppressed = True
        wb.DocumentText = InputString
        If wb.Document Is Nothing Then Return New VeltaNoHtmlTextDocument(InputString)
        ' OpenNew(True) replaces the current document so that the text written next becomes its
        ' whole content.
        wb.Document.OpenNew(True)
        wb.Document.Write(InputString)
        wb.Refresh()
        Return wb.Document

    End Function

    Private Function GetReplyText(ByVal SkURL As String) As String
        Dim ReplyThread As New VeltaNoConfirmRequestThread(SkURL, "", Nothing)
        ' An empty string is returned when the server sent nothing, and it is then parsed like any
        ' other reply.
        If ReplyThread.StreamWebResponse Is Nothing Then Return ""
        Return New IO.StreamReader(ReplyThread.StreamWebResponse).ReadToEnd()
    End Function
    ''' <summary>
    ''' Adds fixed margins around the page's requested size: a 400 by 300 request gives a 600 wide,
    ''' 350 high window, centred on screen.
    ''' </summary>
    Private Sub AutoSizeWindow(ByVal DialogSize As Size)
        MyBase.Height = DialogSize.Height + 50
        MyBase.Width = DialogSize.Width + 200
        MyBase.CenterToScreen()
    End Sub

#Region "IE Emulation Mode"
    Private Function GetIECurrentVersion() As String
        Dim Version As String = Nothing

        Dim VersionValue As Object = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Internet Explorer").GetValue("svcUpdateVersion")
        If VersionValue Is Nothing Then VersionValue = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Internet Explorer").GetValue("Version")
        If Not VersionValue Is Nothing Then
            ' Keeps only the major version before the first dot, so "11.0.9600" yields "11"; a
            ' value with no dot makes Substring throw.
            Version = VersionValue.ToString.Substring(0, VersionValue.ToString().IndexOf("."c))
        Else
            Throw New Exception("Sam, you got something going very wrong into your registry")
        End If

        Return Version
    End Function

    ''' <summary>
    ''' Returns 0 for an empty version. Known majors map to fixed codes, any major of 11 or more
    ''' maps to 11001, and lower or non-numeric values throw.
    ''' </summary>
    Private Function GetIEEmulationCode(ByVal IECurrentVersion As String) As Integer
        If IECurrentVersion Is Nothing OrElse IECurrentVersion.Trim() = "" Then Return 0
        Dim EmulationCode As Integer
        Select Case IECurrentVersion
            Case "7"
                EmulationCode = 7000
            Case "8"
                EmulationCode = 8888
            Case "9"
                EmulationCode = 9999
            Case "10"
                EmulationCode = 10001
            Case Else
                ' We use at least IE 11 so if something goes wrong, try 11001
                If CInt(IECurrentVersion) >= 11 Then EmulationCode = 11001 Else Throw New Exception("IE Version not supported")
        End Select

        Return EmulationCode
    End Function

    Private Sub SetIEEmulationMode()
        ' Any registry or parsing failure is swallowed, leaving the emulation setting unchanged
        ' and the form still usable.
        Try
            Dim IECurrentVersion As String = GetIECurrentVersion()

            Dim IEEmulationCode As Integer = GetIEEmulationCode(IECurrentVersion)

            Dim appName As String = My.Application.Info.AssemblyName
            Dim shKey As String = "HKEY_LOCAL_MACHINE\"
            Dim BrowserEmulationkey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"

            Dim IEemulationkey As String = CType(Registry.CurrentUser.OpenSubKey(BrowserEmulationkey).GetValue(appName + ".exe"), String)

            ' The value is written only when it is missing or differs from the computed code, for
            ' both the normal and the .vshost executable names.
            If (IEemulationkey Is Nothing) OrElse (CType(IEemulationkey, Integer) <> IEEmulationCode) Then
                Registry.SetValue(shKey & BrowserEmulationkey, appName & ".exe", IEEmulationCode)
                Registry.SetValue(shKey & BrowserEmulationkey, appName & ".vshost.exe", IEEmulationCode)
            End If
        Catch ex As Exception
            ' Nothing to do in debug mode ;)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Called from the timer tick while the login page is shown; swallows every exception so a
    ''' half-loaded page cannot stop the polling.
    ''' </summary>
    Private Sub CheckTokensDIVUpdatedValue()
        Try

            If SkViewer Is Nothing OrElse SkViewer.Document Is Nothing Then Exit Sub
            Dim TokenElement As HtmlElement = SkViewer.Document.GetElementById("tokens")

            If TokenElement Is Nothing Then Exit Sub

            If PreviousTokenDivValue <> (If(TokenElement.InnerText, "")) Then
                PreviousTokenDivValue = TokenElement.InnerText
                If CurrentView.LogEnabled Then CurrentView.LogInfo("Tokens Div value changed", PreviousTokenDivValue)
            End If
            ' Any non-empty tokens text counts as the end of the login: the timer stops and hiding
            ' the form makes the pending ShowDialog return to the waiting caller.
            If If(TokenElement.InnerText, "") <> "" Then

                DocumentContentChangeVerifyTimer.Stop()

                Hide()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Expects the size element's text as two space-separated name="value" pairs, width first:
    ''' width="400" height="300" gives Size(400, 300).
    ''' </summary>
    Private Function GetDialogSize() As Size
        Dim SizeElement As HtmlElement = SkViewer.Document.GetElementById("size")
        ' Returning Nothing from a Size function yields an empty Size, which the DocumentCompleted
        ' handler tests with IsEmpty.
        If SizeElement Is Nothing Then Return Nothing
        Try

            Dim SizeValues() As String = SizeElement.InnerText.Split(" ")
            Dim WidthSplit() As String = SizeValues(0).Split("=")
            Dim Width As Integer = CInt(WidthSplit(1).Replace("""", ""))
            Dim HeighSplit() As String = SizeValues(1).Split("=")
            Dim Height As Integer = CInt(HeighSplit(1).Replace("""", ""))

            Return New Size(Width, Height)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub StopTokensDIVUpdated()
        DocumentContentChangeVerifyTimer.Stop()
    End Sub
#End Region

#Region "Viewer events"
    ''' <summary>
    ''' Disposes any previous viewer before adding the new one, so only one WebBrowser docked to
    ''' fill the form exists at a time.
    ''' </summary>
    Private Sub InitialiseSkViewer()

        If Not _SkViewer Is Nothing _
            Then _SkViewer.Dispose()

        _SkViewer = New WebBrowser
        Me.Controls.Add(_SkViewer)
        SkViewer.ObjectForScripting = True
        SkViewer.ScriptErrorsSuppressed = True
        SkViewer.ScrollBarsEnabled = True
        SkViewer.Dock = DockStyle.Fill

        DocumentCompleted = False
    End Sub

    ''' <summary>
    ''' Runs on the UI thread during the DoEvents loops. It records the level and hides the form
    ''' when the page carries a complete answer, resizes the window to the page's requested size,
    ''' and finally sets the flag that releases the waits.
    ''' </summary>
    Private Sub SkViewer_DocumentCompleted(sender As Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles _SkViewer.DocumentCompleted

        If QueryingIEVersion Then
            DocumentCompleted = True
            Exit Sub
        End If


        Dim StateResult As VeltaNoViewState = GetViewLevel(SkViewer.Document)
        ' Both tests are needed: a Nothing state comes from an incomplete meta, and a state
        ' without MetaFound comes from a page with no answer.
        If StateResult IsNot Nothing And MetaFound Then
            ViewLevel = StateResult.ViewLevel
            Me.Hide()
        End If

        Dim DialogContentSize As Size = GetDialogSize()
        If Not DialogContentSize.IsEmpty Then
            AutoSizeWindow(DialogContentSize)
        End If

        Me.Text = SkViewer.DocumentTitle
        DocumentCompleted = True
    End Sub

    ''' <summary>
    ''' Any close, not just one by the user, sets the flag that ends the login loops.
    ''' </summary>
    Private Sub RalraRiaForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        UserClosedWindow = True
    End Sub

    ''' <summary>
    ''' The timer is stopped around the check so the next 1000 ms interval is counted only after the
    ''' check finishes.
    ''' </summary>
    Private Sub _DocumentContentChangeVerifyTimer_Tick(sender As Object, e As EventArgs) Handles _DocumentContentChangeVerifyTimer.Tick
        DocumentContentChangeVerifyTimer.Stop()
        CheckTokensDIVUpdatedValue()
        DocumentContentChangeVerifyTimer.Start()
    End Sub

    ''' <summary>
    ''' Polling for the tokens element begins only once the form is on screen, which means only
    ''' while a login dialog is showing.
    ''' </summary>
    Private Sub RalraRiaForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        TopMost = True
        DocumentContentChangeVerifyTimer.Start()
    End Sub

    Private Sub SkViewer_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles _SkViewer.Navigating
        Dim DoNavigate As Boolean = True
        If True = Not e.Url.ToString.ToUpper.Contains(CurrentView.InitialServeurAddress.Trim.ToUpper + "/SCAN/") Then
            DoNavigate = False
        ElseIf True = Not e.Url.ToString.ToUpper.Contains(CurrentView.InitialServeurAddress.Trim.ToUpper + "js.stripe.com".ToUpper) Then
            DoNavigate = False
        ElseIf True = Not e.Url.ToString.ToUpper.Contains(CurrentView.InitialServeurAddress.Trim.ToUpper + "stripe.network".ToUpper) Then
            DoNavigate = False
        End If

        ' When DoNavigate stays True, navigation inside the form is cancelled and the URL is
        ' passed to the shell to open in the default browser; a failure to start it is reported to
        ' the user.
        If DoNavigate Then
            e.Cancel = True
            Try
                System.Diagnostics.Process.Start(e.Url.ToString)
            Catch NoPorExeption As Exception
                MessageBox.Show("There was an issue starting your default browser." + vbCrLf + vbCrLf + "Error detail: " + NoPorExeption.Message, "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

    End Sub


#End Region

End Class
