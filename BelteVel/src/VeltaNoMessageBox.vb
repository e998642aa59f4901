' Message-box form that shows its text as HTML in the TextDisplay browser and draws an icon and a
' VeltaNoButtonsTray on its own surface. Each constructor builds a VeltaNoMessage, then calls
' InitialiseWindow and then InitialiseMessageDisplay. That creates the tray, loads the HTML, pumps
' messages until the document completes, then sets the icon and sizes the window. Response is set
' by clicking a hovered button, by Enter (the default) or by Escape (empty). HTTP links open
' externally and close the form. While KeyBoardShortcutInitialMessage is non-empty, keys pressed
' in the browser are collected into PressedKeys and echoed instead.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
''' <summary>
''' Dialog showing HTML message text beside an icon, with buttons drawn by a VeltaNoButtonsTray.
''' Answering only hides the form, so Response can still be read afterwards.
''' </summary>
Public Class VeltaNoMessageBox

    ''' <summary>
    ''' MessageWidth goes between the first two headers as the table width, and the message text
    ''' goes between the second header and the footer. A width of "500" yields
    ''' "...width=500&gt;&lt;TD valign=top&gt;..." before the text.
    ''' </summary>
    Private Const cstHTMLHeader1 = "</HTML><BODY bgcolor=#F0F0F0 link=#B70000 marginheight=0 marginwidth=0 vlink=#B70000 alink=#B70000><table border=0 cellpadding=0 cellspacing=0 align=justify height=0 width="
    Private Const cstHTMLHeader2 = "><TD valign=top><font face=calibri size=4 color=#4E4E4E>"
    Private Const cstHTMLFooter = "</font></TD></table></BODY></HTML>"

    ''' <summary>
    ''' These names are what VeltaNoMessage stores as IconName. Error is never chosen there, because
    ''' MessageBoxIcon.Error maps to Exclamation.
    ''' </summary>
    Public Structure MessageBoxIconNames
        Public Const Question As String = "QuestionIconSmall"
        Public Const Exclamation As String = "ExclamationIconSmall"
        Public Const [Error] As String = "ErrorIconSmall"
        Public Const Information As String = "InformationIconSmall"
    End Structure

    Public Shared IconNames As MessageBoxIconNames

    Private _ButtonsTray As VeltaNoButtonsTray
    Private _DefaultResponse As String = ""
    ''' <summary>
    ''' Empty until the user answers; Escape also sets it back to empty.
    ''' </summary>
    Private _Response As String = ""

    ''' <summary>
    ''' Set only after the base SizeWindow has centred the form; calls with FromDerivedClass=True
    ''' leave it unchanged.
    ''' </summary>
    Private _WindowSized As Boolean = False
    Private _DocumentLoaded As Boolean = False

    Private _MessageIcon As Image
    Private _MessageIconArea As New Rectangle

    Private _MessageWidth As String
    Private _IconName As String
    Private _UseWebButtons As Boolean = False

    ''' <summary>
    ''' Keys held down in shortcut-capture mode, with no duplicates, pruned by UpdatePressedKeys
    ''' before each new key is added.
    ''' </summary>
    Private _PressedKeys As New List(Of Keys)
    Private _KeyBoardShortcutInitialMessage As String = ""

    ''' <summary>
    ''' InitializeComponent must run first, because InitialiseWindow and the display setup use
    ''' TextDisplay.
    ''' </summary>
    Public Sub New(ByVal MessageText As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow()
        Dim NewMessage As New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(NewMessage)
    End Sub

    Public Sub New(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As MessageBoxIcon)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(True)
        ' VeltaNoMessage keeps this list object itself, so the caller's later changes to it reach
        ' the tray's source list.
        Dim NewMessage As New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(NewMessage)
    End Sub

    ''' <summary>
    ''' KeyPreview lets the form's KeyDown see keys before child controls. Turning off the browser's
    ''' shortcuts stops its own key commands inside the message.
    ''' </summary>
    Protected Overridable Sub InitialiseWindow(Optional ByVal UseWebButtons As Boolean = False)
        Me.DoubleBuffered = True
        Me.Icon = My.Resources.VeltaNoIcon
        Me.Text = "VeltaNo Electrical"
        Me.KeyPreview = True
        Me.UseWebButtons = UseWebButtons
        Me.TopMost = True
        TextDisplay.WebBrowserShortcutsEnabled = False
    End Sub

    Protected Sub InitialiseMessageDisplay(ByVal Message As VeltaNoMessage)
        _ButtonsTray = New VeltaNoButtonsTray(Me, Message.Buttons, False, False)
        _DefaultResponse = Message.DefaultResponse
        _MessageWidth = Message.Width
        _IconName = Message.IconName
        LoadText(Message)
        ' DoEvents lets DocumentCompleted fire and set DocumentLoaded. The loop spins until that
        ' happens or ShowsPlainText returns True, because SizeWindow needs the rendered document.
        Do
            Application.DoEvents()
            If DocumentLoaded OrElse ShowsPlainText(Message) Then Exit Do
        Loop
        SetMessageIcon()
        SizeWindow()
    End Sub

    Private ReadOnly Property ButtonsTray As VeltaNoButtonsTray
        Get
            Return _ButtonsTray
        End Get
    End Property

    Public ReadOnly Property DefaultResponse As String
        Get
            Return _DefaultResponse
        End Get
    End Property

    Public ReadOnly Property Response As String
        Get
            Return _Response
        End Get
    End Property

    Protected Property WindowSized As Boolean
        Get
            Return _WindowSized
        End Get
        Set(value As Boolean)
            _WindowSized = value
        End Set
    End Property

    Private Property DocumentLoaded As Boolean
        Get
            Return _DocumentLoaded
        End Get
        Set(value As Boolean)
            _DocumentLoaded = value
        End Set
    End Property

    Private ReadOnly Property MessageIcon As Image
        Get
            Return _MessageIcon
        End Get
    End Property

    Private ReadOnly Property MessageIconArea As Rectangle
        Get
            ' A width of 0 means "not set yet"; the first read fixes the area at 80x80 at (20,20).
            If _MessageIconArea.Width = 0 Then
                _MessageIconArea.X = 20
                _MessageIconArea.Y = 20
                _MessageIconArea.Width = 80
                _MessageIconArea.Height = 80
            End If

            Return _MessageIconArea
        End Get
    End Property

    Private ReadOnly Property MessageWidth As String
        Get
            Return _MessageWidth
        End Get
    End Property

    Private ReadOnly Property IconName As String
        Get
            Return _IconName
        End Get
    End Property

    Private Property UseWebButtons As Boolean
        Get
            Return _UseWebButtons
        End Get
        Set(value As Boolean)
            _UseWebButtons = value
        End Set
    End Property

    Private ReadOnly Property PressedKeys As List(Of Keys)
        Get
            Return _PressedKeys
        End Get
    End Property

    Private Property KeyBoardShortcutInitialMessage As String
        Get
            Return _KeyBoardShortcutInitialMessage
        End Get
        Set(value As String)
            _KeyBoardShortcutInitialMessage = value
        End Set
    End Property

    Private Sub SetMessageIcon()
        ' DrawIcon paints this image into MessageIconArea on every paint.
        _MessageIcon = My.Resources.ExclamationIconSmall
    End Sub

    Private Sub LoadText(ByVal Message As VeltaNoMessage)
        TextDisplay.DocumentText = cstHTMLHeader1 & MessageWidth & cstHTMLHeader2 & Message.GetText & cstHTMLFooter
    End Sub

    Private Sub LoadText(ByVal TextMessage As String)
        ' Used for the shortcut echo: it replaces the whole document each time and then repaints
        ' the browser.
        TextDisplay.DocumentText = cstHTMLHeader1 & MessageWidth & cstHTMLHeader2 & TextMessage & cstHTMLFooter
        TextDisplay.Invalidate()
    End Sub

    Private Sub Draw(ByVal MessageBoxGraphics As Graphics)
        ' The tray and the icon are both drawn on the form's own surface, not inside the browser.
        ButtonsTray.Draw(MessageBoxGraphics)
        DrawIcon(MessageBoxGraphics)
    End Sub

    Private Sub DrawIcon(ByVal MessageBoxGraphics As Graphics)
        If MessageIcon IsNot Nothing Then MessageBoxGraphics.DrawImage(MessageIcon, MessageIconArea)
    End Sub

    Private Sub CloseForValidation()
        ' Does nothing when no button is under the mouse; otherwise it records that button's
        ' PromptID.
        If ButtonsTray.MouseOverButton IsNot Nothing Then
            _Response = ButtonsTray.MouseOverButton.PromptID
            Me.Hide()
        End If
    End Sub

    Private Sub CloseForCancel()
        _Response = ""
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Refresh renders the document before it is measured. The browser is capped at 750x500 with
    ''' scroll bars turned on past either limit. The form is then 30 pixels wider than the browser's
    ''' right edge and 120 taller than its bottom. Example: a 900x700 content area becomes 750x500
    ''' with scroll bars.
    ''' </summary>
    Protected Overridable Sub SizeWindow(Optional ByVal FromDerivedClass As Boolean = False)

        TextDisplay.Refresh()
        Dim NewRectangle As Rectangle = GetMessageContentArea()
        Dim NewSize As New Size(NewRectangle.Width, NewRectangle.Height)
        TextDisplay.Size = NewSize
        If TextDisplay.Height > 500 Then
            TextDisplay.ScrollBarsEnabled = True
            TextDisplay.Height = 500
        End If
        If TextDisplay.Width > 750 Then
            TextDisplay.ScrollBarsEnabled = True
            TextDisplay.Width = 750
        End If
        Me.Width = TextDisplay.Right + 30
        Me.Height = TextDisplay.Bottom + 120
        ' Derived classes pass True to place the form themselves, which skips both centring and
        ' the WindowSized flag.
        If Not FromDerivedClass Then
            Me.CenterForm()
            WindowSized = True
        End If
    End Sub

    Public Sub CenterForm()
        ' Centres in the working area of the screen holding the form's top-left corner, using
        ' integer division. A 600x400 form on a 1920x1040 area at the origin goes to (660,320).
        Dim TargetScreen As Rectangle = Screen.FromPoint(Me.Location).WorkingArea
        Dim NewLeft As Integer = TargetScreen.Left + (TargetScreen.Width - Width) \ 2
        Dim NewTop As Integer = TargetScreen.Top + (TargetScreen.Height - Height) \ 2
        Me.Location = New Point(NewLeft, NewTop)
    End Sub

    ''' <summary>
    ''' Win32 GetKeyState reports a key's toggle state in the low bit and its down state in the high
    ''' bit.
    ''' </summary>
    <DllImport("user32", exactspelling:=True, setlasterror:=True)>
    Private Shared Function GetKeyState(ByVal nVirtKey As Short) As Integer
    End Function

    Private Sub HandleKeyDown(ByVal KeyCode As Keys)
        ' Escape gives an empty response, Enter gives DefaultResponse, and every other key is
        ' ignored.
        Select Case KeyCode
            Case Keys.Escape
                CloseForCancel()
                Exit Sub
            Case Keys.Enter
                _Response = DefaultResponse
                Me.Hide()
        End Select

    End Sub

    Private Sub UpdateKeyBoardShortCutMessage()
        ' Joins key names with " + " after the initial message. PressedKeys {ControlKey, S}
        ' appends "ControlKey + S".
        Dim UserInfo As String = ""
        For Each PressedKey In PressedKeys
            If UserInfo <> "" Then
                UserInfo += " + "
            End If
            UserInfo = UserInfo & PressedKey.ToString
        Next
        Dim NewText As String = KeyBoardShortcutInitialMessage & UserInfo
        LoadText(NewText)
    End Sub

    Private Sub UpdatePressedKeys()
        ' Walks backwards so removing an entry does not skip the next one. Keys whose
        ' GetHeldKeyState result is 0 or 1 are dropped.
        For KeyIndex = PressedKeys.Count - 1 To 0 Step -1
            Dim PressedKey = PressedKeys(KeyIndex)
            Dim KeyState = GetHeldKeyState(PressedKey)
            If KeyState = 1 OrElse KeyState = 0 Then
                PressedKeys.Remove(PressedKey)
            End If
        Next
    End Sub

    Public Function GetPressedKeys() As HashSet(Of Keys)
        ' Returns a copy, so callers cannot change PressedKeys through it.
        Return New HashSet(Of Keys)(PressedKeys)
    End Function

    Private Sub ClearNewShortcut()
        ' Afterwards the display shows only the initial shortcut message.
        PressedKeys.Clear()
        UpdateKeyBoardShortCutMessage()
    End Sub

    Private Sub VeltaNoMessageBox_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        HandleKeyDown(e.KeyCode)
    End Sub

    Private Sub VeltaNoMessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Focus()
    End Sub

    Private Sub VeltaNoMessageBox_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        ' Hover tracking is what lets the click handler and CloseForValidation know which button
        ' is meant.
        ButtonsTray.SetMouseOverButton(e.Location)
    End Sub

    Private Sub VeltaNoMessageBox_MouseClick(sender As Object, e As MouseEventArgs) Handles MyBase.MouseClick
        ' Clicks that miss every button are ignored; a hit records the button's Prompt.
        If ButtonsTray.MouseOverButton IsNot Nothing Then
            _Response = ButtonsTray.MouseOverButton.Prompt
            Me.Hide()
        End If
    End Sub

    Private Sub VeltaNoMessageBox_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Draw(e.Graphics)
    End Sub

    Private Sub TextDisplay_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles TextDisplay.DocumentCompleted
        ' Ends the wait loop in InitialiseMessageDisplay.
        DocumentLoaded = True
    End Sub

    Private Sub TextDisplay_GotFocus(sender As Object, e As EventArgs) Handles TextDisplay.GotFocus
        ' Keeps the form active when the embedded browser takes focus.
        Activate()
    End Sub


    Private Sub TextDisplay_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles TextDisplay.Navigating
        ' Setting DocumentText navigates to about:blank, which has no "HTTP" in it, so loading
        ' goes ahead. Any URL containing HTTP in any case, https included, is cancelled and opened
        ' with Process.Start. The form then closes whether or not the start worked.
        If e.Url.ToString.Trim.ToUpper.Contains("HTTP") Then
            e.Cancel = True
            Try
                Process.Start(e.Url.ToString)
            Catch ex As Exception
                MessageBox.Show("There was an issue starting your default browser." & vbNewLine & vbNewLine & "Error detail: " & ex.Message, "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Me.Close()
        End If
    End Sub

    Private Sub TextDisplay_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles TextDisplay.PreviewKeyDown
        ' In capture mode each new key is added once and the echo is refreshed. Otherwise Enter
        ' and Escape are handled the same as in the form's KeyDown while the browser has focus.
        If KeyBoardShortcutInitialMessage.Trim <> "" Then
            UpdatePressedKeys()
            If Not PressedKeys.Contains(e.KeyCode) Then
                PressedKeys.Add(e.KeyCode)
            End If
            UpdateKeyBoardShortCutMessage()
        Else
            HandleKeyDown(e.KeyCode)
        End If
    End Sub

    Private Sub VeltaNoMessageBox_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Plays the exclamation sound on first display, whatever icon the message uses.
        My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
    End Sub

End Class
