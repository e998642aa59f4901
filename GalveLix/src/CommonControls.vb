' Provides a quick-setup logo picker and a custom message box that renders its text in a
' WebBrowser. The message box wraps the text in HTML and waits for the page to load, showing the
' text plain if it never loads. It then sizes itself to the rendered body and centres on the
' working area of its screen. Its buttons are not controls: a tray object holds them and works out
' their positions from the form's current size, while the form paints them and routes mouse and
' key input to them. A button click, Enter or Escape stores a Response string and hides the form.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports ElviNo
Imports System.ComponentModel


#Region "Quick Setup Frames"
Public Class VeltaNoQuickSetupFrame
End Class
Public Class VeltaNoQuickSetupLogoSelector
	Inherits PictureBox
	Private _DefaultText As String
	Private Property Font As Font
	Private Property ForeColor As Color
	Private ReadOnly Property DefaultText As String
		Get
			If _DefaultText Is Nothing Then _DefaultText = "Double-Click to" & vbCrLf & "select a logo."
			Return _DefaultText
		End Get
	End Property
	Private Property SelectedImage As Image

	''' <summary>
	''' The selector adds itself to the given parent, so the caller needs no separate Controls.Add.
	''' It starts as a 125 by 125 white, bordered square.
	''' </summary>
	Public Sub New(ByVal Parent As Control)
		Parent.Controls.Add(Me)
		Me.Width = 125
		Me.Height = Me.Width
		Me.BackgroundImageLayout = ImageLayout.Zoom
		' The font size goes through the shared rescaling helper, so the hint text follows the
		' same scaling as other controls.
		Me.Font = New System.Drawing.Font("Arial", VeltaNoCommonControlTools.GetRescaledFontSize(10))
		Me.ForeColor = Color.FromArgb(120, 20, 20, 20)
		Me.BackColor = Color.White
		Me.BorderStyle = BorderStyle.FixedSingle
	End Sub
	Private ReadOnly Property DefaultTextRetangle As System.Drawing.Rectangle
		Get
		End Get
	End Property

	Private Sub LogoSelector_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
		Dim LogoOpenFD As New OpenFileDialog
		Dim DefaultImage As Image = Nothing

		' Any result other than Cancel is taken as a choice, so the file name is used as returned.
		If LogoOpenFD.ShowDialog(Me) <> Windows.Forms.DialogResult.Cancel Then
			Try
				' Any failure to load the file as an image lands in the Catch, and the box keeps
				' its previous picture and look.
				Dim SelectedImage = Image.FromFile(LogoOpenFD.FileName)
				Me.BackgroundImage = SelectedImage
				' Once a logo is set, the border and white background are removed so the image
				' stands alone; the hint text also stops drawing because BackgroundImage is no
				' longer Nothing.
				Me.BorderStyle = Windows.Forms.BorderStyle.None
				Me.BackColor = Color.Transparent
			Catch ex As Exception
				MessageBox.Show("The file selected is not an image file.", "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			End Try
		End If
	End Sub

	''' <summary>
	''' RectangleF is a structure passed ByVal, so the centred copy must be returned and used by the
	''' caller. For example, with a width of 125 and text 85 wide, X = (125 - 85) / 2 = 20.
	''' </summary>
	Private Function CenterTextDisplayedArea(ByVal SourceArea As RectangleF) As RectangleF
		SourceArea.X = (Me.Width - SourceArea.Width) / 2
		SourceArea.Y = (Me.Height - SourceArea.Height) / 2

		Return SourceArea
	End Function
	Private Sub Draw(LogoSelectorGraphics As Graphics)
		' The hint text is drawn only while no logo image is set.
		If Me.BackgroundImage Is Nothing Then
			Using TextBrush As New System.Drawing.SolidBrush(Me.ForeColor)
				Dim TextSize = LogoSelectorGraphics.MeasureString(Me.DefaultText, Me.Font)
				Dim TextDisplayedArea As New RectangleF
				TextDisplayedArea.Size = TextSize
				TextDisplayedArea = CenterTextDisplayedArea(TextDisplayedArea)
				LogoSelectorGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
				LogoSelectorGraphics.DrawString(Me.DefaultText, Me.Font, TextBrush, TextDisplayedArea)
			End Using
		End If
	End Sub

	Private Sub LogoSelector_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
		Me.Draw(e.Graphics)
	End Sub
End Class
#End Region

#Region "Messages Boxes"
Public Class VeltaNoQuickSetupMessageBox

	Private Const cstHTMLHeader1 As String = "</HTML><BODY bgcolor=#F0F0F0 link=#B70000 marginheight=0 marginwidth=0 vlink=#B70000 alink=#B70000><table border=0 cellpadding=0 cellspacing=0 align=justify height=0 width="
	Private Const cstHTMLHeader2 As String = "><TD valign=top><font face=calibri size=4 color=#4E4E4E>"
	Private Const cstHTMLFooter As String = "</font></TD></table></BODY></HTML>"
	''' <summary>
	''' These constants match the case labels in SetMessageIcon and the keys it reads from the
	''' session's icon table.
	''' </summary>
	Public Structure MessageBoxIconNames
		Const Question = "QuestionIconSmall"
		Const Exclamation = "ExclamationIconSmall"
		Const [Error] = "ErrorIconSmall"
		Const Information = "InformationIconSmall"
	End Structure
	Public Shared IconNames As MessageBoxIconNames
	Private _ButtonsTray As VeltaNoQuickSetupMessageBoxButtonsTray
	Public ReadOnly Property Session As ElviNo.VeltaNoSession
	Public ReadOnly Property DefaultResponse As String = ""
	Public ReadOnly Property Response As String = ""
	Protected Property WindowSized As Boolean = False
	Private Property DocumentLoaded As Boolean = False
	Private _PlainTextDisplay As Label
	Private ReadOnly Property MessageIcon As Image
	Private _MessageIconArea As Rectangle = New Rectangle
	''' <summary>
	''' The icon area is filled in on first read, when its width is still 0, and stays at 20,20 with
	''' an 80 by 80 size after that.
	''' </summary>
	Private ReadOnly Property MessageIconArea As Rectangle
		Get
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
	Private ReadOnly Property IconName As String

#Region "Initialisations"
	''' <summary>
	''' MyClass makes this class's own InitialiseWindow and InitialiseMessageDisplay run here even
	''' where a derived class overrides them. The window gets the global session before the message
	''' is built and displayed.
	''' </summary>
	Public Sub New(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As MessageBoxIcon)
		InitializeComponent()
		MyClass.InitialiseWindow(VeltaNoGlobalStuff.Session)
		Dim VeltaNoMesg As New VeltaNoMessage(MessageText, Buttons, Icon)
		MyClass.InitialiseMessageDisplay(VeltaNoMesg)
	End Sub
	Protected Sub InitialiseMessageDisplay(Message As VeltaNoMessage)
		' The tray is built before sizing, but it reads the form's Width and Height each time it
		' is asked, so button positions follow the size SizeWindow sets later.
		Me._ButtonsTray = New VeltaNoQuickSetupMessageBoxButtonsTray(Me, Message.Buttons, Message.GotIt)
		Me._DefaultResponse = Message.DefaultResponse
		Me._MessageWidth = Message.Width
		Me._IconName = Message.IconName
		' A prompt's text is got once: getting it clears the prompt variables it fills.
		Dim MessageText As String = Message.GetText
		MyClass.LoadText(MessageText)
		' Pumps messages until DocumentCompleted sets DocumentLoaded. SizeWindow reads
		' Document.Body.ScrollRectangle, which needs the loaded body. Where the event does not
		' come in time (no HTML engine, as under Mono), the text is shown plain instead.
		Dim WaitStart As Date = Date.Now
		Do
			Application.DoEvents()
			If Not VeltaNoPlainTextDisplay.KeepWaiting(DocumentLoaded, WaitStart) Then
				Exit Do
			End If
		Loop
		' Without a loaded document, the text goes to a plain-text display taken over from
		' TextDisplay, and SizeWindow measures that instead.
		If Not DocumentLoaded Then _PlainTextDisplay = VeltaNoPlainTextDisplay.Show(TextDisplay, _PlainTextDisplay, MessageText)
		SetMessageIcon(Message.IconName)
		SizeWindow()
	End Sub
	Protected Overridable Sub InitialiseWindow(Session As ElviNo.VeltaNoSession)
		Me._Session = Session
		Me.DoubleBuffered = True
		Me.Icon = My.Resources.VeltaNoLogoIcon
		Me.Text = "VeltaNo Electrical"
		Me.KeyPreview = True
	End Sub
#End Region

#Region "Dsiplay properties"
	Private ReadOnly Property ButtonsTray As VeltaNoQuickSetupMessageBoxButtonsTray
		Get
			Return Me._ButtonsTray
		End Get
	End Property
	''' <summary>
	''' An icon name matching none of the cases leaves MessageIcon as Nothing, so DrawIcon draws
	''' nothing.
	''' </summary>
	Private Sub SetMessageIcon(IconName As String)
		Select Case IconName
			Case "ExclamationIconSmall"
				Me._MessageIcon = VeltaNoGlobalStuff.Session.StandardModeSystemIcons("ExclamationIconSmall")
			Case "QuestionIconSmall"
				Me._MessageIcon = VeltaNoGlobalStuff.Session.StandardModeSystemIcons("QuestionIconSmall")
			Case "ErrorIconSmall"
				Me._MessageIcon = VeltaNoGlobalStuff.Session.StandardModeSystemIcons("ErrorIconSmall")
			Case "InformationIconSmall"
				Me._MessageIcon = VeltaNoGlobalStuff.Session.StandardModeSystemIcons("InformationIconSmall")
		End Select
	End Sub

	Private Sub LoadText(MessageText As String)
		' The message width is placed straight into the table's width attribute, between the two
		' header constants.
		Me.TextDisplay.DocumentText = cstHTMLHeader1 & Me.MessageWidth & cstHTMLHeader2 & MessageText & cstHTMLFooter
	End Sub
#End Region

#Region "Drawing"
	''' <summary>
	''' The buttons and the icon are drawn by the form's own Paint handler, so any change to them
	''' needs an Invalidate on the form.
	''' </summary>
	Private Sub Draw(MessageBoxGraphics As Graphics)
		Me.ButtonsTray.Draw(MessageBoxGraphics)
		Me.DrawIcon(MessageBoxGraphics)
	End Sub
	Private Sub DrawIcon(MessageBoxGraphics As Graphics)
		If Me.MessageIcon IsNot Nothing Then
			MessageBoxGraphics.DrawImage(Me.MessageIcon, Me.MessageIconArea)
		End If
	End Sub
	Private Sub CloseForValidation()
		If Me.ButtonsTray.MouseOverButton IsNot Nothing Then
			Me._Response = Me.ButtonsTray.MouseOverButton.PromptID
			Me.Hide()
		End If
	End Sub
	Private Sub CloseForCancel()
		Me._Response = ""
		Me.Hide()
	End Sub
	''' <summary>
	''' When FromDerivedClass is True the window is sized but not centred, and WindowSized stays as
	''' it was, so the caller can finish the layout and centre it itself.
	''' </summary>
	Protected Overridable Sub SizeWindow(Optional ByVal FromDerivedClass As Boolean = False)
		' Refresh is needed only for the HTML display, so the body reports its rendered size.
		If _PlainTextDisplay Is Nothing Then Me.TextDisplay.Refresh()
		' A Nothing Document means the plain-text path, so its area is taken from the plain
		' display.
		Dim ScrollRectangle As Rectangle = If(Me.TextDisplay.Document Is Nothing, VeltaNoPlainTextDisplay.GetArea(Me.TextDisplay, _PlainTextDisplay), Me.TextDisplay.Document.Body.ScrollRectangle)
		Dim MaxSize As New Size(ScrollRectangle.Width, ScrollRectangle.Height)
		Me.TextDisplay.Size = MaxSize
		' The text area is capped at 500 high and 750 wide, with scroll bars turned on for
		' whatever no longer fits.
		If Me.TextDisplay.Height > 500 Then
			Me.TextDisplay.ScrollBarsEnabled = True
			Me.TextDisplay.Height = 500
		End If
		If Me.TextDisplay.Width > 750 Then
			Me.TextDisplay.ScrollBarsEnabled = True
			Me.TextDisplay.Width = 750
		End If
		' The form is 30 wider and 120 taller than the text area's far edges. The tray's Top is
		' the form height minus 100, so the buttons start 20 pixels below the text's bottom.
		Me.Width = Me.TextDisplay.Right + 30
		Me.Height = Me.TextDisplay.Bottom + 120
		If Not FromDerivedClass Then
			Me.CenterForm()
			Me.WindowSized = True
		End If
	End Sub
	Public Sub CenterForm()
		Dim WorkingA As Rectangle = Screen.FromPoint(Me.Location).WorkingArea
		' Integer division keeps the location whole. For example, a 1920-wide working area and an
		' 800-wide form give Left = 0 + 1120 \ 2 = 560.
		Dim Left As Integer = WorkingA.Left + (WorkingA.Width - Me.Width) \ 2
		Dim Top As Integer = WorkingA.Top + (WorkingA.Height - Me.Height) \ 2
		Me.Location = New Point(Left, Top)
	End Sub
#End Region

#Region "Event handlers"
	''' <summary>
	''' Escape clears Response and Enter takes DefaultResponse. Both only hide the form, so Response
	''' can still be read afterwards.
	''' </summary>
	Private Sub HandleKeyDown(KeyCode As System.Windows.Forms.Keys)
		Select Case KeyCode
			Case Keys.Escape
				Me.CloseForCancel()
			Case Keys.Enter
				Me._Response = Me.DefaultResponse
				Me.Hide()
		End Select
	End Sub
	Private Sub VeltaNoMessageBox_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		Me.HandleKeyDown(e.KeyCode)
	End Sub
	Private Sub VeltaNoMessageBox_Load(sender As Object, e As EventArgs) Handles Me.Load
		Me.Focus()
	End Sub
	''' <summary>
	''' A click counts only when the last MouseMove left a button under the mouse.
	''' </summary>
	Private Sub VeltaNoMessageBox_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
		If Me.ButtonsTray.MouseOverButton IsNot Nothing Then
			Me._Response = Me.ButtonsTray.MouseOverButton.Prompt
			Me.Hide()
		End If
	End Sub
	''' <summary>
	''' Each move re-tests the buttons, and the tray repaints only when the hovered button changes.
	''' </summary>
	Private Sub VeltaNoMessageBox_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
		Me.ButtonsTray.SetMouseOverButton(e.Location)
	End Sub
	Private Sub VeltaNoMessageBox_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
		e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
		Me.Draw(e.Graphics)
	End Sub
	Private Sub TextDisplay_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles TextDisplay.DocumentCompleted
		Me.DocumentLoaded = True
	End Sub
	Private Sub TextDisplay_GotFocus(sender As Object, e As EventArgs) Handles TextDisplay.GotFocus
		Me.Activate()
	End Sub
	''' <summary>
	''' The test is case-insensitive because of ToUpper. Any URL containing HTTP is cancelled here
	''' and handed to the system to open; other navigations go ahead inside the control.
	''' </summary>
	Private Sub TextDisplay_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles TextDisplay.Navigating
		If e.Url.ToString.Trim.ToUpper.Contains("HTTP") Then
			e.Cancel = True
			Try
				System.Diagnostics.Process.Start(e.Url.ToString)
			Catch Ex As Exception
				VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & ControlChars.NewLine & ControlChars.NewLine & _
															"Error detail: " & Ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End Try
		End If
	End Sub
	''' <summary>
	''' The WebBrowser takes keys itself, so its PreviewKeyDown is routed to the same handler as the
	''' form's KeyDown, which KeyPreview enables.
	''' </summary>
	Private Sub TextDisplay_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles TextDisplay.PreviewKeyDown
		Me.HandleKeyDown(e.KeyCode)
	End Sub
	''' <summary>
	''' The same system sound plays whatever icon the message uses.
	''' </summary>
	Private Sub VeltaNoMessageBox_Shown(sender As Object, e As EventArgs) Handles Me.Shown
		My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
	End Sub
#End Region
End Class
Public Class VeltaNoQuickSetupMessageBoxButton
	Public ReadOnly Property PromptID As String
	Public ReadOnly Property Prompt As String
	Public Property Width As Integer
	Private Property TextSize As Size

	Public Property MouseOverColor As Color = Color.FromArgb(128, 78, 78, 78)
	Public ReadOnly Property ParentTray As VeltaNoQuickSetupMessageBoxButtonsTray
	Private Property ContourColor As Color = Color.FromArgb(255, 78, 78, 78)
	Public Property Font As Font = New Font("Calibri", CSng(13), FontStyle.Bold)

	''' <summary>
	''' PromptID and Prompt both hold the given text, and the width is measured at once. Changing
	''' Font later needs another SetSize to keep Width and the text area in step.
	''' </summary>
	Public Sub New(ByVal ParentTray As VeltaNoQuickSetupMessageBoxButtonsTray, Text As String)
		Me._ParentTray = ParentTray
		Me._PromptID = Text
		Me._Prompt = Text

		Me.SetSize()
	End Sub

	''' <summary>
	''' Index 0 sits against the tray's right edge, and each later button sits 5 pixels left of the
	''' one before it, so the recursion walks back to index 0. For example, with a tray Right of 400
	''' and widths 80 and 70, the buttons start at 320 and 245.
	''' </summary>
	Public ReadOnly Property Left As Integer
		Get
			Select Case Me.Index
				Case 0
					Return Me.ParentTray.Right - Me.Width
				Case Else
					Dim PreviousButton As VeltaNoQuickSetupMessageBoxButton = Me.ParentTray.Buttons.Item(Me.Index - 1)
					Return PreviousButton.Left - Me.Width - 5
			End Select
		End Get
	End Property
	Public ReadOnly Property Top As Integer
		Get
			Return Me.ParentTray.Top
		End Get
	End Property
	Public ReadOnly Property Height As Integer
		Get
			Return Me.ParentTray.Height
		End Get
	End Property
	Public ReadOnly Property DisplayedArea As Rectangle
		Get
			Return New Rectangle With {.X = Me.Left, .Y = Me.Top, .Width = Me.Width, .Height = Me.Height}
		End Get
	End Property
	Private ReadOnly Property TextArea As Rectangle
		Get
			Dim textDisplayedArea As New Rectangle
			textDisplayedArea.Size = Me.TextSize
			' The text is centred in the button and then shifted 2 pixels right.
			textDisplayedArea.X = Me.Left + CInt((Me.Width - textDisplayedArea.Width) / 2) + 2
			textDisplayedArea.Y = Me.Top + CInt((Me.Height - textDisplayedArea.Height) / 2)
			Return textDisplayedArea
		End Get
	End Property

	Public ReadOnly Property Index As Integer
		Get
			' The index is a linear IndexOf in the tray's list, so it is recomputed on every
			' position read.
			Return Me.ParentTray.Buttons.IndexOf(Me)
		End Get
	End Property
	Public Function HitTest(ByVal MousePosition As Point) As VeltaNoQuickSetupMessageBoxButton
		If Me.DisplayedArea.Contains(MousePosition) Then
			Return Me
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' The hover fill is painted before the outline so the contour stays visible on top of it.
	''' </summary>
	Public Sub Draw(MessageBoxGraphics As Graphics)
		Using ContourPen As New Pen(Me.ContourColor, 2)
			Using ButtonRoundRectPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(Me.DisplayedArea, 5)
				If Me.ParentTray.MouseOverButton Is Me Then
					Using MouseOverBrush As New SolidBrush(Me.MouseOverColor)
						MessageBoxGraphics.FillPath(MouseOverBrush, ButtonRoundRectPath)
					End Using
				End If
				MessageBoxGraphics.DrawPath(ContourPen, ButtonRoundRectPath)
			End Using
		End Using
		Using TextBrush As New SolidBrush(Me.ContourColor)
			MessageBoxGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
			MessageBoxGraphics.DrawString(Me.Prompt, Me.Font, TextBrush, Me.TextArea)
		End Using
	End Sub
	Public Sub SetSize()
		Me._TextSize = TextRenderer.MeasureText(Me.Prompt, Me.Font)
		' Each button is 40 pixels wider than its measured text, giving 20 pixels of padding on
		' each side.
		Me.Width = Me._TextSize.Width + 40
	End Sub
End Class
Public Class VeltaNoQuickSetupMessageBoxButtonsTray
	Public ReadOnly Property ParentMessageBox As VeltaNoQuickSetupMessageBox
	Public ReadOnly Property Buttons As New List(Of VeltaNoQuickSetupMessageBoxButton)
	Public Property Height As Integer
	Private _MouseOverButton As VeltaNoQuickSetupMessageBoxButton
	Public Property MouseOverButton As VeltaNoQuickSetupMessageBoxButton
		Get
			Return _MouseOverButton
		End Get
		Set(value As VeltaNoQuickSetupMessageBoxButton)
			' Invalidating only on a real change stops each mouse move from repainting the whole
			' form.
			If Not value Is _MouseOverButton Then
				_MouseOverButton = value
				Me.ParentMessageBox.Invalidate()
			End If
		End Set
	End Property

	''' <summary>
	''' The tray is 35 high, and it takes its right edge and top from the message box's size at the
	''' moment they are read.
	''' </summary>
	Public Sub New(ByVal ParentMessageBox As VeltaNoQuickSetupMessageBox, ByVal ButtonPromptIDs As List(Of String), ByVal GotIt As Boolean)
		Me._ParentMessageBox = ParentMessageBox
		Me.Height = 35
		Me.SetButtons(ButtonPromptIDs, GotIt)
	End Sub

	Public ReadOnly Property Right As Integer
		Get
			Return Me.ParentMessageBox.Width - 50
		End Get
	End Property
	Public ReadOnly Property Top As Integer
		Get
			Return Me.ParentMessageBox.Height - 100
		End Get
	End Property

	Private Sub SetButtons(ButtonPromptIDs As List(Of String), ByVal GotIt As Boolean)
		' A Nothing list gives a single OK button, but an empty list gives no buttons, and GotIt
		' may still add one.
		If ButtonPromptIDs Is Nothing Then
			ButtonPromptIDs = New List(Of String)
			ButtonPromptIDs.Add("OK")
		End If
		Dim TopIndex = ButtonPromptIDs.Count - 1
		' The prompts are added in reverse, so the last prompt gets index 0 and sits rightmost,
		' and the buttons read left to right in the given order. The Got it! button is added last
		' and so sits leftmost.
		For Index As Integer = TopIndex To 0 Step -1
			Dim CurrentPromptID = ButtonPromptIDs.Item(Index)
			Me.Buttons.Add(New VeltaNoQuickSetupMessageBoxButton(Me, CurrentPromptID))
		Next

		If GotIt = True Then
			Me.Buttons.Add(New VeltaNoQuickSetupMessageBoxButton(Me, "Got it!"))
		End If
	End Sub

	Public Sub Draw(MessageBoxGraphics As Graphics)
		For Each CurrentButton In Me.Buttons
			CurrentButton.Draw(MessageBoxGraphics)
		Next
	End Sub
	Public Sub SetMouseOverButton(ByVal MousePosition As Point)
		' The first button whose area holds the point wins. If none does, the hover is cleared.
		For Each CurrentButton In Me.Buttons
			Dim hitTestResult = CurrentButton.HitTest(MousePosition)
			If hitTestResult IsNot Nothing Then
				Me.MouseOverButton = hitTestResult : Exit Sub
			End If
		Next
		Me.MouseOverButton = Nothing
	End Sub
End Class
#End Region

#Region "Tool tips"
#End Region
