' Shows a message window that renders its text as HTML in an embedded browser, paints its own icon
' and button tray, and records the chosen button or key in Response. Each constructor runs
' InitialiseWindow and then InitialiseMessageDisplay. That second step builds the tray, loads the
' HTML, waits for it to load (falling back to plain text if it does not), and then sizes and
' centres the window. Two constructors switch to shortcut-capture mode. In that mode, key presses
' are gathered into PressedKeys and written back into the message after each key. The caller reads
' the keys through GetPressedKeys.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class VeltaNoMessageBox

    '-------------------------------------------------------------------
    'HTML templates used to display the message text
    '-------------------------------------------------------------------
    Private Const cstHTMLHeader1 As String = "</HTML><BODY bgcolor=#F0F0F0 link=#B70000 marginheight=0 marginwidth=0 vlink=#B70000 alink=#B70000><table border=0 cellpadding=0 cellspacing=0 align=justify height=0 width="
    ''' <summary>
    ''' LoadText places MessageWidth between cstHTMLHeader1 and this piece, so the message's width
    ''' becomes the table's width attribute.
    ''' </summary>
    Private Const cstHTMLHeader2 As String = "><TD valign=top><font face=calibri size=4 color=#4E4E4E>"
    Private Const cstHTMLFooter As String = "</font></TD></table></BODY></HTML>"

    'Use those corresponding strings to reference icon names in the standard system
    'icons when using the message box
    Public Shared IconNames As MessageBoxIconNames
    ''' <summary>
    ''' SetMessageIcon resolves these names first against the form's UI icons and then against the
    ''' session's system icons.
    ''' </summary>
    Public Structure MessageBoxIconNames
        Const Question As String = "QuestionIconSmall"
        Const Exclamation As String = "ExclamationIconSmall"
        Const [Error] As String = "ErrorIconSmall"
        Const Information As String = "InformationIconSmall"
    End Structure

    '-------------------------------------------------------------------
    'Privates fields
    '-------------------------------------------------------------------
    Private _ButtonsTray As VeltaNoButtonsTray
    Private _Session As VeltaNoSession
    ''' <summary>
    ''' Copied from the message in InitialiseMessageDisplay and given back as Response when Enter is
    ''' pressed.
    ''' </summary>
    Private _DefaultResponse As String = ""
    ''' <summary>
    ''' Stays empty until a button or key sets it; Escape sets it back to empty.
    ''' </summary>
    Private _Response As String = ""
    Private _WindowSized As Boolean = False
    ''' <summary>
    ''' Set only by DocumentCompleted and polled by InitialiseMessageDisplay. It is never reset, so
    ''' later reloads do not wait again.
    ''' </summary>
    Private _DocumentLoaded As Boolean = False
    Private _MessageIcon As Image
    ''' <summary>
    ''' Left empty until MessageIconArea is first read, which fills in the fixed placement.
    ''' </summary>
    Private _MessageIconArea As Rectangle = New Rectangle()
    Private _MessageWidth As String
    Private _IconName As String
    Private _UseWebButtons As Boolean = False
    ''' <summary>
    ''' Keys are kept in the order they were first pressed, and each key appears once because the
    ''' key handlers check Contains before adding.
    ''' </summary>
    Private _PressedKeys As New List(Of Keys)
    ''' <summary>
    ''' A non-Nothing item turns on shortcut capture in KeyDown and KeyUp and forces the
    ''' keyboard-shortcut icon.
    ''' </summary>
    Private _RibbonItem As VeltaNoRibbonItem = Nothing
    ''' <summary>
    ''' Holds the HTML prefix of the shortcut prompt. When it is non-empty, keys arriving at the
    ''' browser are captured instead of answering the box.
    ''' </summary>
    Private _KeyBoardShortcutInitialMessage As String = ""
    ''' <summary>
    ''' Holds what VeltaNoPlainTextDisplay.Show returned when the HTML page did not load in time.
    ''' While it is set, LoadText and SizeWindow work from the plain text.
    ''' </summary>
    Private _PlainTextDisplay As Label

    '------------------------------------------------------------------
    'constructors
    '------------------------------------------------------------------
    Public Sub New(ByVal Message As VeltaNoMessage)

        ' This call is required by the designer.
        InitializeComponent()

        ' A prompt's text is got once, first: getting the prompts of the title and the buttons
        ' clears the prompt variables that it fills.
        Dim MessageText As String = Message.GetText()
        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(VeltaNoGlobalStuff.Session)
        ' The text captured before InitialiseWindow is passed in, so the prompt lookups made
        ' during initialisation do not affect it.
        InitialiseMessageDisplay(Message, MessageText)

    End Sub
    ''' <summary>
    ''' Builds the message from standard button and icon choices. Web buttons stay off because the
    ''' UseWebButtons argument is left at its default.
    ''' </summary>
    Public Sub New(ByVal MessageText As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(VeltaNoGlobalStuff.Session)
        Dim Message As VeltaNoMessage = New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(Message)

    End Sub
    ''' <summary>
    ''' Always shows an OK button with the information icon, and appends the tutorial frame below
    ''' the caller's text.
    ''' </summary>
    Public Sub New(ByVal MessageText As String, ByVal TutorialID As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(VeltaNoGlobalStuff.Session, True)
        Dim Buttons As MessageBoxButtons = MessageBoxButtons.OK
        Dim Icon As MessageBoxIcon = MessageBoxIcon.Information
        ' The resource bytes are decoded as UTF-8, and the [TutorialID] placeholder is then
        ' replaced with the given ID.
        Dim TutorialString As String = System.Text.Encoding.UTF8.GetString(My.Resources.TutorialFrameCode)
        TutorialString = TutorialString.Replace("[TutorialID]", TutorialID)
        ' Two line breaks separate the caller's text from the tutorial frame.
        MessageText = MessageText & "<br><br>" & TutorialString
        Dim Message As VeltaNoMessage = New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(Message)

    End Sub
    ''' <summary>
    ''' The button labels come straight from the list, and their text is what Response receives when
    ''' one of them is clicked.
    ''' </summary>
    Public Sub New(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As MessageBoxIcon)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(VeltaNoGlobalStuff.Session, True)
        Dim Message As VeltaNoMessage = New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(Message)

    End Sub
    ''' <summary>
    ''' Opens the window in shortcut-capture mode for a ribbon command. Setting RibbonItem is what
    ''' routes the form's KeyDown into key capture.
    ''' </summary>
    Public Sub New(ByVal RibbonItem As VeltaNoRibbonItem)

        ' This call is required by the designer.
        InitializeComponent()

        ' With no item given, only the designer setup runs.
        If RibbonItem Is Nothing Then Exit Sub

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(VeltaNoGlobalStuff.Session, True)
        PressedKeys.Clear()
        Me.RibbonItem = RibbonItem
        Dim CurrentShortCutText = RibbonItem.GetShortCutLabel(True)
        ' An empty or blank current shortcut is shown as "(None)".
        If CurrentShortCutText.Trim = "" Then CurrentShortCutText = "(None)"
        ' The prefix ends inside an open green strong tag, so the key names appended by
        ' UpdateKeyBoardShortCutMessage appear in green.
        Me.KeyBoardShortcutInitialMessage = "<strong>Press keys to define new shortcut.</strong><br><br>(You can retype to make corrections.)<br><br>- Command button: <strong>" & RibbonItem.ItemText(False) & "</strong><br>- Current shortcut: <strong style=""color:blue"">" & CurrentShortCutText & "</strong><br>- New shortcut: <strong style=""color:green"">"
        Dim MessageText As String = Me.KeyBoardShortcutInitialMessage
        ' "Clear shortcut" is handled in MouseClick: it empties the keys and answers "OK".
        Dim Buttons As New List(Of String) From {"OK", "Cancel", "Clear shortcut"}
        Dim Icon As [MessageBoxIcon] = MessageBoxIcon.Information
        Dim Message As VeltaNoMessage = New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(Message)

    End Sub
    ''' <summary>
    ''' Shortcut capture for a button on a form. RibbonItem stays Nothing here, so keys are captured
    ''' only through the browser's PreviewKeyDown, which checks the non-empty prefix.
    ''' </summary>
    Public Sub New(ByVal GraphicalObject As VeltaNoGraphicalObject, ByVal ReferenceForm As IVeltaNoUI)

        ' This call is required by the designer.
        InitializeComponent()
        ' The method returns after the designer setup alone if there is no object, no catalogue
        ' ID, or no parent form of type VeltaNoForm.
        If GraphicalObject Is Nothing Then Exit Sub

        Dim ButtonCommandID As String = ""
        ' The catalogue ID is the command name shown in the prompt. Without that property the ID
        ' stays empty and the constructor returns.
        If GraphicalObject.CatalogueIDProperty IsNot Nothing Then ButtonCommandID = GraphicalObject.CatalogueIDProperty.GetValue(GraphicalObject, True).Trim
        If ButtonCommandID = "" Then Exit Sub

        Dim ParentForm As VeltaNoForm = TryCast(ReferenceForm, VeltaNoForm)
        If ParentForm Is Nothing Then Exit Sub

        ' Add any initialization after the InitializeComponent() call.
        InitialiseWindow(VeltaNoGlobalStuff.Session, True)
        PressedKeys.Clear()
        ' Unlike the ribbon constructor, the current shortcut comes from the parent form rather
        ' than from the item itself.
        Dim CurrentShortCutText = ParentForm.GetShortCutLabelForGraphicalObject(GraphicalObject, False)
        If CurrentShortCutText.Trim = "" Then CurrentShortCutText = "(None)"
        Me.KeyBoardShortcutInitialMessage = "<strong>Press keys to define new shortcut.</strong><br><br>(You can retype to make corrections.)<br><br>- Command button: <strong>" & ButtonCommandID & "</strong><br>- Current shortcut: <strong style=""color:blue"">" & CurrentShortCutText & "</strong><br>- New shortcut: <strong style=""color:green"">"
        Dim MessageText As String = Me.KeyBoardShortcutInitialMessage
        Dim Buttons As New List(Of String) From {"OK", "Cancel", "Clear shortcut"}
        Dim Icon As [MessageBoxIcon] = MessageBoxIcon.Information
        Dim Message As VeltaNoMessage = New VeltaNoMessage(MessageText, Buttons, Icon)
        InitialiseMessageDisplay(Message)

    End Sub


    '================================================================================================================================================================
    'Public properties
    '================================================================================================================================================================
    Private ReadOnly Property ButtonsTray() As VeltaNoButtonsTray
        Get
            Return _ButtonsTray
        End Get
    End Property
    Public ReadOnly Property Session() As VeltaNoSession
        Get
            Return _Session
        End Get
    End Property
    Public ReadOnly Property DefaultResponse() As String
        Get
            Return _DefaultResponse
        End Get
    End Property
    Public ReadOnly Property Response() As String
        Get
            Return _Response
        End Get
    End Property

    '================================================================================================================================================================
    'Private properties
    '================================================================================================================================================================
    Protected Property WindowSized() As Boolean
        Get
            Return _WindowSized
        End Get
        Set(ByVal value As Boolean)
            _WindowSized = value
        End Set
    End Property


    Private Property DocumentLoaded() As Boolean
        Get
            Return _DocumentLoaded
        End Get
        Set(ByVal value As Boolean)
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
            ' Width 0 marks an area not yet set, so the fixed 80×80 square at (20, 20) is filled
            ' in on first use and kept afterwards.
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
            ' In ribbon shortcut mode the icon name is fixed, whatever the message asked for.
            If Me.RibbonItem IsNot Nothing Then Return "KeyBoardShortcutIcon"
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
    Private Property RibbonItem As VeltaNoRibbonItem
        Get
            Return _RibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _RibbonItem = value
        End Set
    End Property
    Private Property KeyBoardShortcutInitialMessage As String
        Get
            Return _KeyBoardShortcutInitialMessage
        End Get
        Set(value As String)
            _KeyBoardShortcutInitialMessage = value
        End Set
    End Property


    '================================================================================================================================================================
    ' Private Methods
    '================================================================================================================================================================
    Private Sub SetMessageIcon(ByVal IconName As String)
        ' The cases are tried in order and the first true one wins. If none match, _MessageIcon
        ' keeps its value, and DrawIcon draws nothing while it is Nothing.
        Select Case True

            Case Me.RibbonItem IsNot Nothing
                Me._MessageIcon = VeltaNoGlobalStuff.Session.StandardModeSystemIcons("KeyBoardShortcutIcon")

            ' The key is checked in UIIcons, but the image is taken from StandardModeUIIcons.
            Case VeltaNoForm.UIIcons.ContainsKey(IconName)
                Me._MessageIcon = VeltaNoForm.StandardModeUIIcons(IconName)

            Case Session.SystemIcons.ContainsKey(IconName)
                Me._MessageIcon = Session.StandardModeSystemIcons(IconName)

        End Select
    End Sub
    Private Sub LoadText(ByVal TextMessage As String)

        ' The whole page is rebuilt on each call. For example, a width of "400" gives
        ' "...width=400><TD valign=top>..." around the text.
        TextDisplay.DocumentText = cstHTMLHeader1 & MessageWidth & cstHTMLHeader2 & TextMessage & cstHTMLFooter
        TextDisplay.Invalidate()
        ' Once the plain-text fallback exists, each reload, including shortcut updates, also
        ' refreshes the label.
        If _PlainTextDisplay IsNot Nothing Then VeltaNoPlainTextDisplay.Show(TextDisplay, _PlainTextDisplay, TextMessage)

    End Sub
    Protected Overridable Sub InitialiseWindow(ByVal Session As VeltaNoSession, Optional ByVal UseWebButtons As Boolean = False)

        Me._Session = Session
        ' Double buffering reduces flicker when the tray and icon are repainted on mouse moves.
        Me.DoubleBuffered = True
        Me.Icon = My.Resources.VeltaNoLogoIconFilled
        Me.Text = Me.Session.Prompts.GetPrompt("VeltaNo Electrical")
        ' KeyPreview lets the form's KeyDown and KeyUp see keys before the focused control does.
        Me.KeyPreview = True
        Me.UseWebButtons = UseWebButtons
        Me.TopMost = True
        ' Turning off the browser's own shortcuts keeps key combinations from being handled by the
        ' page while shortcuts are being captured.
        TextDisplay.WebBrowserShortcutsEnabled = False

    End Sub

    ''' <summary>
    ''' The tray and the icon are painted directly on the form rather than hosted as controls, so
    ''' hit testing goes through ButtonsTray.
    ''' </summary>
    Private Sub Draw(ByVal MessageBoxGraphics As Graphics)

        ButtonsTray.Draw(MessageBoxGraphics)
        DrawIcon(MessageBoxGraphics)

    End Sub
    Private Sub DrawIcon(ByVal MessageBoxGraphics As Graphics)

        If MessageIcon IsNot Nothing Then MessageBoxGraphics.DrawImage(MessageIcon, MessageIconArea)

    End Sub
    Private Sub CloseForValidation()

        ' Nothing happens unless a button is currently under the mouse, as last set by MouseMove.
        If ButtonsTray.MouseOverButton IsNot Nothing Then

            _Response = ButtonsTray.MouseOverButton.PromptID
            ' Hiding rather than disposing keeps the form alive, so Response can still be read
            ' afterwards.
            Me.Hide()

        End If

    End Sub
    Private Sub CloseForCancel()

        ' An empty Response is how a cancel is distinguished from any button choice.
        _Response = ""
        Me.Hide()

    End Sub
    Protected Overridable Sub SizeWindow(Optional ByVal FromDerivedClass As Boolean = False)

        'Size window so that all of the text is visible
        If _PlainTextDisplay Is Nothing Then TextDisplay.Refresh()
        ' With no loaded document, the area comes from the plain-text label instead of the HTML
        ' body.
        Dim SR As Rectangle = If(TextDisplay.Document Is Nothing, VeltaNoPlainTextDisplay.GetArea(TextDisplay, _PlainTextDisplay), TextDisplay.Document.Body.ScrollRectangle)
        Dim MessageBoxSize As New Size(SR.Width, SR.Height)
        TextDisplay.Size = MessageBoxSize

        'Limit the maximum Web browser control wise
        If TextDisplay.Height > 500 Then
            TextDisplay.ScrollBarsEnabled = True
            TextDisplay.Height = 500
        End If

        If TextDisplay.Width > 750 Then
            TextDisplay.ScrollBarsEnabled = True
            TextDisplay.Width = 750
        End If

        'Resize the form for the size of the web browser
        Me.Width = TextDisplay.Right + 30
        Me.Height = TextDisplay.Bottom + 120

        ' A derived class that passes True does its own centring and sets WindowSized itself.
        If Not FromDerivedClass Then
            CenterForm()
            WindowSized = True
        End If
    End Sub
    Public Sub CenterForm()

        'Re-position the form to the center of the screen
        Dim ScreenRect As Rectangle = Screen.FromPoint(Me.Location).WorkingArea
        ' Integer division centres the form in the working area of the screen it sits on. For a
        ' 1920×1040 area at (0, 0) and a 780×620 form, this gives (570, 210).
        Dim hOffset As Integer = ScreenRect.Left + (ScreenRect.Width - Me.Width) \ 2
        Dim vOffset As Integer = ScreenRect.Top + (ScreenRect.Height - Me.Height) \ 2
        Me.Location = New Point(hOffset, vOffset)

    End Sub
    Private Sub HandleKeyDown(ByVal KeyCode As Keys)

        ' Only Escape and Enter answer the box, and every other key is ignored.
        Select Case KeyCode
            Case Keys.Escape
                CloseForCancel()

            Case Keys.Enter
                _Response = DefaultResponse
                Me.Hide()
        End Select

    End Sub
    Private Sub UpdateKeyBoardShortCutMessage()

        ' Names are joined with " + " in press order. For example, Ctrl then S gives "ControlKey +
        ' S".
        Dim KeyBoardCombination As String = ""
        For Each KeyCode As Keys In PressedKeys
            If KeyBoardCombination <> "" Then KeyBoardCombination = KeyBoardCombination & " + "
            KeyBoardCombination = KeyBoardCombination & KeyCode.ToString
        Next
        Dim NewMessageText As String = KeyBoardShortcutInitialMessage & KeyBoardCombination
        LoadText(NewMessageText)

    End Sub
    Private Sub UpdatePressedKeys()

        ' The loop walks backwards so that removing an item does not skip the next one.
        For i As Integer = PressedKeys.Count - 1 To 0 Step -1
            Dim KeyCode As Keys = PressedKeys.Item(i)
            'Clear any pressed key that is not pressed anymore
            Dim KeyState As Integer = GetKeyState(KeyCode)
            ' GetKeyState reports only Shift, Ctrl or Alt as held down, so any other key is
            ' dropped at the next key press. Pressing Ctrl, A and then B leaves Ctrl and B.
            If KeyState = 1 Or KeyState = 0 Then PressedKeys.Remove(KeyCode)
        Next

    End Sub
    Public Function GetPressedKeys() As HashSet(Of Keys)
        ' The caller gets a copy without order, so changing it does not touch the captured list.
        Return New HashSet(Of Keys)(PressedKeys)
    End Function
    Private Sub ClearNewShortcut()

        ' The message is rewritten at once, so the green part of the prompt becomes empty.
        PressedKeys.Clear()
        UpdateKeyBoardShortCutMessage()

    End Sub

    '================================================================================================================================================================
    ' Constructors and initialisation methods
    '================================================================================================================================================================
    Protected Sub InitialiseMessageDisplay(ByVal Message As VeltaNoMessage)
        ' The text is read here, after InitialiseWindow has already run in these constructors.
        InitialiseMessageDisplay(Message, Message.GetText())
    End Sub
    Protected Sub InitialiseMessageDisplay(ByVal Message As VeltaNoMessage, ByVal MessageText As String)

        ' The tray is built before LoadText, because later paints and mouse events use it.
        _ButtonsTray = New VeltaNoButtonsTray(Me, Message.Buttons, Message.GotIt, False)

        _DefaultResponse = Message.DefaultResponse
        _MessageWidth = Message.Width
        _IconName = Message.IconName
        LoadText(MessageText)

        ' Pumps the message loop until DocumentCompleted sets DocumentLoaded, because SizeWindow
        ' reads the loaded body's scroll size. Where the event does not come in time (no HTML
        ' engine, as under Mono), the text is shown plain instead. DocumentLoaded is never
        ' reset, so later reloads from the shortcut display do not wait.
        Dim WaitStart As Date = Date.Now
        ' DoEvents keeps the message loop running, so DocumentCompleted can fire while the
        ' constructor waits.
        Do
            System.Windows.Forms.Application.DoEvents()
        Loop Until Not VeltaNoPlainTextDisplay.KeepWaiting(DocumentLoaded, WaitStart) 'Wait until embedded HTML page is loaded before sizing
        ' This is reached only when KeepWaiting gave up before the page loaded. The plain label
        ' then replaces the HTML view for sizing.
        If Not DocumentLoaded Then _PlainTextDisplay = VeltaNoPlainTextDisplay.Show(TextDisplay, _PlainTextDisplay, MessageText)

        ' The icon is chosen before SizeWindow, which also centres the window.
        SetMessageIcon(Message.IconName)
        SizeWindow()

    End Sub

    '================================================================================================================================================================
    ' Keyboard event handlers
    '================================================================================================================================================================
    ''' <summary>
    ''' Managed stand-in for user32 GetKeyState, which exists only on Windows: a Shift, Ctrl or Alt
    ''' key that Control.ModifierKeys shows down gets the high-order bit; any other key reads as
    ''' released (0).
    ''' </summary>
    Private Shared Function GetKeyState(ByVal nVirtKey As Short) As Integer
        Dim Modifier As Keys
        ' Left, right and generic forms of each modifier all map to the same ModifierKeys flag.
        Select Case CType(nVirtKey, Keys)
            Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey
                Modifier = Keys.Shift
            Case Keys.ControlKey, Keys.LControlKey, Keys.RControlKey
                Modifier = Keys.Control
            Case Keys.Menu, Keys.LMenu, Keys.RMenu
                Modifier = Keys.Alt
            Case Else
                Return 0
        End Select
        ' &H8000 is the held-down value here. UpdatePressedKeys keeps any key whose value is
        ' neither 0 nor 1.
        If (Control.ModifierKeys And Modifier) = Modifier Then Return &H8000
        Return 0
    End Function

    '================================================================================================================================================================
    ' Events handlers
    '================================================================================================================================================================
    Private Sub VeltaNoMessageBox_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' In ribbon mode, released keys are purged before the new key is added, and the prompt is
        ' rewritten after each key.
        If Me.RibbonItem IsNot Nothing Then
            UpdatePressedKeys()
            If Not PressedKeys.Contains(e.KeyCode) Then PressedKeys.Add(e.KeyCode)
            UpdateKeyBoardShortCutMessage()
        Else
            HandleKeyDown(e.KeyCode)
        End If
    End Sub


    Private Sub VeltaNoMessageBox_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' KeyUp only redraws and removes nothing, so the last combination stays shown after the
        ' keys are released. That is the combination OK then confirms.
        If Me.RibbonItem IsNot Nothing Then
            UpdateKeyBoardShortCutMessage()
        End If
    End Sub

    Private Sub VeltaNoMessageBox_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Focusing on load lets key presses reach the form's handlers without a click first.
        Me.Focus()
    End Sub

    Private Sub VeltaNoMessageBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' The hover state set here is the only thing MouseClick and CloseForValidation use to pick
        ' a button.
        ButtonsTray.SetMouseOverButton(e.Location)
    End Sub
    Private Sub VeltaNoMessageBox_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        If ButtonsTray.MouseOverButton IsNot Nothing Then
            ' The label is trimmed and upper-cased before comparing, so spacing or case changes to
            ' "Clear shortcut" still match.
            If ButtonsTray.MouseOverButton.PromptID.Trim.ToUpper = "CLEAR SHORTCUT" Then
                PressedKeys.Clear()
                ' The captured keys are emptied and the answer is OK, so the caller reads an empty
                ' set through GetPressedKeys.
                _Response = "OK"
            Else
                _Response = ButtonsTray.MouseOverButton.PromptID
            End If
            Me.Hide()
        End If
    End Sub
    Private Sub VeltaNoMessageBox_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Anti-aliasing applies to everything drawn for the tray and the icon.
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Draw(e.Graphics)
    End Sub
    Private Sub TextDisplay_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles TextDisplay.DocumentCompleted
        ' This is what ends the waiting loop in InitialiseMessageDisplay.
        DocumentLoaded = True
    End Sub
    Private Sub TextDisplay_GotFocus(sender As Object, e As System.EventArgs) Handles TextDisplay.GotFocus
        ' Activating the form when the browser takes focus keeps the window in the foreground.
        Me.Activate()
    End Sub

    Private Sub TextDisplay_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles TextDisplay.Navigating
        ' Any address containing "http" in any case is cancelled in the embedded view and opened
        ' with the system's default handler instead.
        If e.Url.ToString.Trim.ToUpper.Contains("HTTP") Then
            e.Cancel = True
            'Launch the URL in the default browser
            Try
                System.Diagnostics.Process.Start(e.Url.ToString)
            Catch ex As Exception
                VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
            ' The box is closed rather than hidden after a link is followed, whether or not the
            ' launch succeeded, and Response is left unchanged.
            Me.Close()
        End If
    End Sub

    Private Sub TextDisplay_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles TextDisplay.PreviewKeyDown
        ' This covers both capture modes, because the graphical-object constructor sets only the
        ' prefix, not RibbonItem.
        If KeyBoardShortcutInitialMessage.Trim <> "" Then
            UpdatePressedKeys()
            If Not PressedKeys.Contains(e.KeyCode) Then PressedKeys.Add(e.KeyCode)
            UpdateKeyBoardShortCutMessage()
        Else
            HandleKeyDown(e.KeyCode)
        End If
    End Sub

    Private Sub VeltaNoMessageBox_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        ' The exclamation sound plays each time the window is shown, whatever icon is displayed.
        My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
    End Sub

End Class
