' Shows a dialog where the user picks a layout insertion point by clicking one of five circular
' zones on a picture box or a manual-choice label, and reads the choice back through Response.
' Mouse moves over the picture box store the pointer position and repaint the box, and its Paint
' handler fills whichever zone contains that position. A click in a zone or on the label records
' the response and closes the form. VeltaNoButtonsTray owns a list of VeltaNoButton objects, lays
' them out right to left along the bottom of its parent form, tracks which one is under the
' pointer, and repaints the form when that changes. Each button works out its own bounds from its
' index in the tray's list and draws itself as either an outlined button or a filled green one.
Imports System.Drawing.Drawing2D

''' <summary>
''' Dialog that turns a click into a Responses value; Response stays Cancelled until a zone or the
''' manual label is clicked.
''' </summary>
Public Class VeltaNoLayoutInsertionPointSelector

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Icon = My.Resources.VeltaNoLogoIcon
        Text = "Layout insertion point selector"
        PositionSelectorPictureBox.BackgroundImageLayout = ImageLayout.Center
        PositionSelectorPictureBox.BackgroundImage = My.Resources.LayoutSelectorBkground
        ' The tray gets this form as its parent, so its hover changes repaint this form and its
        ' layout follows the form's size; False means no extra "Got it!" button is appended after
        ' Cancel.
        Dim ButtonsPrompts_IDs As New List(Of String)
        ButtonsPrompts_IDs.Add("Cancel")
        _ButtonsTray = New VeltaNoButtonsTray(Me, ButtonsPrompts_IDs, False)

    End Sub

    ''' <summary>
    ''' Cancelled is the default, Manual comes from the label, and the other five map one to one to
    ''' the circular zones.
    ''' </summary>
    Enum Responses
        Cancelled
        Manual
        CenterTop
        CenterBottom
        CenterLeft
        CenterRight
        FullCenter
    End Enum

    Public ReadOnly Property Response() As Responses
        Get
            Return _Response
        End Get
    End Property

    ''' <summary>
    ''' Starts as Cancelled, so any way of leaving the form other than a zone click or a label click
    ''' reports Cancelled.
    ''' </summary>
    Private _Response As Responses = Responses.Cancelled

    Private ReadOnly Property ButtonsTray() As VeltaNoButtonsTray
        Get
            Return _ButtonsTray
        End Get
    End Property

    ''' <summary>
    ''' Shared template circle built once: a 50x50 rectangle with X and Y at -25, so the circle is
    ''' centred on the origin with radius 25. Each zone clones it and translates the clone, so the
    ''' translation becomes the zone's centre.
    ''' </summary>
    Private Shared ReadOnly Property SelectionCircleGraphicsPath() As GraphicsPath
        Get
            If _SelectionCircleGraphicsPath Is Nothing Then
                _SelectionCircleGraphicsPath = New GraphicsPath
                Dim EllipseCenteredRectangle As Rectangle
                With EllipseCenteredRectangle
                    .Width = 50
                    .Height = .Width
                    .X = 0 - CInt(.Width / 2)
                    .Y = 0 - CInt(.Height / 2)
                    _SelectionCircleGraphicsPath.AddEllipse(EllipseCenteredRectangle)
                End With
            End If
            Return _SelectionCircleGraphicsPath
        End Get
    End Property

    ''' <summary>
    ''' Form painting covers only the button tray; zone highlights are drawn in the picture box's
    ''' own Paint handler.
    ''' </summary>
    Private Sub Draw(ByVal FormGraphics As Graphics)
        ButtonsTray.Draw(FormGraphics)
    End Sub

    ''' <summary>
    ''' Tests the stored pointer against each zone in order and fills only the first one that
    ''' contains it. The zone centres are at least 70 px apart and each circle is 50 px across, so
    ''' at most one zone lights up. When the pointer is outside every zone nothing is drawn and the
    ''' background image shows unchanged.
    ''' </summary>
    Private Sub DrawSelectorPictureBox(ByVal SelectorPictureBoxGraphics As Graphics)
        With SelectorPictureBoxGraphics
            Select Case True
                Case FullCenterGraphicsPath.IsVisible(CurrentMouseLocation)
                    .FillPath(HighLightBrush, FullCenterGraphicsPath)
                Case CenterTopGraphicsPath.IsVisible(CurrentMouseLocation)
                    .FillPath(HighLightBrush, CenterTopGraphicsPath)
                Case CenterBottomGraphicsPath.IsVisible(CurrentMouseLocation)
                    .FillPath(HighLightBrush, CenterBottomGraphicsPath)
                Case CenterLeftGraphicsPath.IsVisible(CurrentMouseLocation)
                    .FillPath(HighLightBrush, CenterLeftGraphicsPath)
                Case CenterRightGraphicsPath.IsVisible(CurrentMouseLocation)
                    .FillPath(HighLightBrush, CenterRightGraphicsPath)
            End Select
        End With
    End Sub

    Private _ButtonsTray As VeltaNoButtonsTray
    Private Shared _SelectionCircleGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Last pointer position in picture-box coordinates. Picture box MouseMove writes it, and both
    ''' painting and click handling read it, so a click is judged by the position of the most recent
    ''' move.
    ''' </summary>
    Private _CurrentMouseLocation As Point

    ''' <summary>
    ''' Half-transparent gray (alpha 128), so the background image stays visible under a highlight.
    ''' </summary>
    Private Shared _HighLightColor As Color = Color.FromArgb(128, 78, 78, 78)
    Private Property CurrentMouseLocation() As Point
        Get
            Return _CurrentMouseLocation
        End Get
        Set(ByVal value As Point)
            _CurrentMouseLocation = value
        End Set
    End Property

    Private _HighlightBrush As SolidBrush
    Private ReadOnly Property HighLightBrush() As SolidBrush
        Get
            If _HighlightBrush Is Nothing Then _HighlightBrush = New SolidBrush(_HighLightColor)
            Return _HighlightBrush
        End Get
    End Property

    ''' <summary>
    ''' Tracks whether the pointer is inside any zone. The setter repaints only when the value
    ''' changes, which clears the highlight once the pointer leaves all zones.
    ''' </summary>
    Private _MouseOverCross As Boolean = False
    Private Property MouseOverCross() As Boolean
        Get
            Return _MouseOverCross
        End Get
        Set(ByVal value As Boolean)
            If _MouseOverCross <> value Then
                _MouseOverCross = value
                PositionSelectorPictureBox.Invalidate()
            End If
        End Set
    End Property

    Private _FullCenterGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Centre zone: the template is cloned and translated to (168,116), so it covers points within
    ''' 25 px of that point. For example (180,120) is inside, at a distance of about 12.6. The
    ''' matrix is disposed right after use.
    ''' </summary>
    Private ReadOnly Property FullCenterGraphicsPath() As GraphicsPath
        Get
            If _FullCenterGraphicsPath Is Nothing Then
                _FullCenterGraphicsPath = SelectionCircleGraphicsPath.Clone
                Dim Transformation As New Matrix
                Transformation.Translate(168, 116) ' Ajust to pictureBox's location.
                _FullCenterGraphicsPath.Transform(Transformation)
                Transformation.Dispose()
            End If
            Return _FullCenterGraphicsPath
        End Get
    End Property

    Private _CenterTopGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Top zone centred at (168,25), 91 px above the centre zone.
    ''' </summary>
    Private ReadOnly Property CenterTopGraphicsPath() As GraphicsPath
        Get
            If _CenterTopGraphicsPath Is Nothing Then
                _CenterTopGraphicsPath = SelectionCircleGraphicsPath.Clone
                Dim Transformation As New Matrix
                Transformation.Translate(168, 25) ' Ajust to pictureBox's location.
                _CenterTopGraphicsPath.Transform(Transformation)
                Transformation.Dispose()
            End If
            Return _CenterTopGraphicsPath
        End Get
    End Property

    Private _CenterBottomGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Bottom zone centred at (168,207), 91 px below the centre zone.
    ''' </summary>
    Private ReadOnly Property CenterBottomGraphicsPath() As GraphicsPath
        Get
            If _CenterBottomGraphicsPath Is Nothing Then
                _CenterBottomGraphicsPath = SelectionCircleGraphicsPath.Clone
                Dim Transformation As New Matrix
                Transformation.Translate(168, 207) ' Ajust to pictureBox's location.
                _CenterBottomGraphicsPath.Transform(Transformation)
                Transformation.Dispose()
            End If
            Return _CenterBottomGraphicsPath
        End Get
    End Property

    Private _CenterLeftGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Left zone centred at (98,116), 70 px left of the centre zone.
    ''' </summary>
    Private ReadOnly Property CenterLeftGraphicsPath() As GraphicsPath
        Get
            If _CenterLeftGraphicsPath Is Nothing Then
                _CenterLeftGraphicsPath = SelectionCircleGraphicsPath.Clone
                Dim Transformation As New Matrix
                Transformation.Translate(98, 116) ' Ajust to pictureBox's location.
                _CenterLeftGraphicsPath.Transform(Transformation)
                Transformation.Dispose()
            End If
            Return _CenterLeftGraphicsPath
        End Get
    End Property

    Private _CenterRightGraphicsPath As GraphicsPath
    ''' <summary>
    ''' Right zone centred at (238,116), 70 px right of the centre zone.
    ''' </summary>
    Private ReadOnly Property CenterRightGraphicsPath() As GraphicsPath
        Get
            If _CenterRightGraphicsPath Is Nothing Then
                _CenterRightGraphicsPath = SelectionCircleGraphicsPath.Clone
                Dim Transformation As New Matrix
                Transformation.Translate(238, 116) ' Ajust to pictureBox's location.
                _CenterRightGraphicsPath.Transform(Transformation)
                Transformation.Dispose()
            End If
            Return _CenterRightGraphicsPath
        End Get
    End Property

    ''' <summary>
    ''' Releases the GDI+ paths and brush. Each backing field is set to Nothing after disposal, so a
    ''' later getter call builds a new object instead of returning a disposed one.
    ''' </summary>
    Private Sub VeltaNoLayoutInsertionPointSelector_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        If SelectionCircleGraphicsPath IsNot Nothing Then
            SelectionCircleGraphicsPath.Dispose()
            _SelectionCircleGraphicsPath = Nothing
        End If

        If HighLightBrush IsNot Nothing Then
            HighLightBrush.Dispose()
            _HighlightBrush = Nothing
        End If

        If FullCenterGraphicsPath IsNot Nothing Then
            FullCenterGraphicsPath.Dispose()
            _FullCenterGraphicsPath = Nothing
        End If

        If CenterTopGraphicsPath IsNot Nothing Then
            CenterTopGraphicsPath.Dispose()
            _CenterTopGraphicsPath = Nothing
        End If

        If CenterBottomGraphicsPath IsNot Nothing Then
            CenterBottomGraphicsPath.Dispose()
            _CenterBottomGraphicsPath = Nothing
        End If

        If CenterLeftGraphicsPath IsNot Nothing Then
            CenterLeftGraphicsPath.Dispose()
            _CenterLeftGraphicsPath = Nothing
        End If

        If CenterRightGraphicsPath IsNot Nothing Then
            CenterRightGraphicsPath.Dispose()
            _CenterRightGraphicsPath = Nothing
        End If

    End Sub

    ''' <summary>
    ''' A click on the form's own surface counts only when the tray reports a hovered button. The
    ''' only button is Cancel, so Response stays Cancelled and the form is hidden.
    ''' </summary>
    Private Sub VeltaNoMessageBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If ButtonsTray.MouseOverButton IsNot Nothing Then Me.Hide()
    End Sub

    ''' <summary>
    ''' Hover is rechecked on every move; the tray repaints the form only when the hovered button
    ''' changes.
    ''' </summary>
    Private Sub VeltaNoLayoutInsertionPointSelector_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ButtonsTray.SetMouseOverButton(e.Location)
    End Sub

    Private Sub VeltaNoLayoutInsertionPointSelector_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Anti-aliasing is set before drawing so the rounded button outlines are smooth.
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Draw(e.Graphics)
    End Sub

    ''' <summary>
    ''' Hit-tests the position saved by the last MouseMove in the same zone order as painting, so
    ''' the zone chosen is the one shown highlighted. Clicks outside every zone do nothing.
    ''' </summary>
    Private Sub PositionSelectorPictureBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PositionSelectorPictureBox.MouseDown
        With PositionSelectorPictureBox

            Select Case True
                Case FullCenterGraphicsPath.IsVisible(CurrentMouseLocation)
                    _Response = Responses.FullCenter
                    Me.Close()
                Case CenterTopGraphicsPath.IsVisible(CurrentMouseLocation)
                    _Response = Responses.CenterTop
                    Me.Close()
                Case CenterBottomGraphicsPath.IsVisible(CurrentMouseLocation)
                    _Response = Responses.CenterBottom
                    Me.Close()
                Case CenterLeftGraphicsPath.IsVisible(CurrentMouseLocation)
                    _Response = Responses.CenterLeft
                    Me.Close()
                Case CenterRightGraphicsPath.IsVisible(CurrentMouseLocation)
                    _Response = Responses.CenterRight
                    Me.Close()
            End Select
        End With
    End Sub

    Private Sub PositionSelectorPictureBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PositionSelectorPictureBox.MouseMove
        ' Stored first because the IsVisible tests below and the later Paint both read it.
        CurrentMouseLocation = e.Location
        With PositionSelectorPictureBox
            Select Case True
                Case FullCenterGraphicsPath.IsVisible(CurrentMouseLocation), _
                   CenterTopGraphicsPath.IsVisible(CurrentMouseLocation), CenterBottomGraphicsPath.IsVisible(CurrentMouseLocation), _
                   CenterLeftGraphicsPath.IsVisible(CurrentMouseLocation), CenterRightGraphicsPath.IsVisible(CurrentMouseLocation)
                    ' Invalidates on every move inside a zone. MouseOverCross stays True when the
                    ' pointer moves straight from one zone to another and would not trigger a
                    ' repaint by itself.
                    .Invalidate()
                    MouseOverCross = True
                Case Else
                    MouseOverCross = False
            End Select
        End With
    End Sub

    Private Sub PositionSelectorPictureBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PositionSelectorPictureBox.Paint
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        DrawSelectorPictureBox(e.Graphics)
    End Sub

    Private Sub SetManuelLabel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SetManuelLabel.MouseDown
        ' A label click closes the form at once with Manual.
        _Response = Responses.Manual
        Me.Close()
    End Sub

    Private Sub SetManuelLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetManuelLabel.MouseEnter
        ' Same half-transparent gray as the zone highlight.
        SetManuelLabel.BackColor = Color.FromArgb(128, 78, 78, 78)
    End Sub

    Private Sub SetManuelLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetManuelLabel.MouseLeave
        SetManuelLabel.BackColor = Color.Transparent
    End Sub

End Class


''' <summary>
''' One tray button. Its position comes from its index in the parent tray's Buttons list, its width
''' from the measured prompt text, and its top and height from the tray.
''' </summary>
Public Class VeltaNoButton
    Public Sub New(ByVal ParentTray As VeltaNoButtonsTray, ByVal PromptID As String, Optional ByVal WebButton As Boolean = False)
        _ParentTray = ParentTray
        _PromptID = PromptID
        Select Case True
            ' Without a session the prompt ID itself is displayed, for example "Cancel"; otherwise
            ' the ID is looked up through the session's prompts.
            Case ElviNo.VeltaNoGlobalStuff.Session Is Nothing
                _Prompt = PromptID
            Case Else
                _Prompt = ElviNo.VeltaNoGlobalStuff.Session.Prompts.GetPrompt(Me.PromptID)
        End Select
        ' Set before SetSize because the setter swaps the font for a bold or regular one, and the
        ' measured width depends on that font.
        Me.WebButton = WebButton
        SetSize()
    End Sub

    Private _PromptID As String
    Public ReadOnly Property PromptID() As String
        Get
            Return _PromptID
        End Get
    End Property

    Private _Prompt As String
    Public ReadOnly Property Prompt() As String
        Get
            Return _Prompt
        End Get
    End Property

    Public ReadOnly Property Left() As Integer
        Get
            ' Buttons are right-aligned: index 0 ends at the tray's Right, and each later button
            ' sits left of its predecessor with a 5 px gap. Example: tray Right 350 and button 0
            ' width 100 give Left 250; button 1 width 80 gives 250-80-5 = 165. The lookup recurses
            ' through every predecessor.
            Select Case Index
                Case 0
                    Return ParentTray.Right - Width
                Case Else
                    Dim PreviousButton As VeltaNoButton = ParentTray.Buttons(Index - 1)
                    Return PreviousButton.Left - Width - 5
            End Select
        End Get
    End Property

    Public ReadOnly Property Top() As Integer
        Get
            Return ParentTray.Top
        End Get
    End Property

    Private _Width As Integer
    Public Property Width() As Integer
        Get
            Return _Width
        End Get
        Set(ByVal value As Integer)
            _Width = value
        End Set
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return ParentTray.Height
        End Get
    End Property

    Public ReadOnly Property DisplayedArea() As Rectangle
        Get
            ' Used for both hit-testing and drawing, so the clickable area matches what is
            ' painted.
            Return New Rectangle With {.X = Left, .Y = Top, .Width = Width, .Height = Height}
        End Get
    End Property

    Private _TextSize As Size
    Private Property TextSize() As Size
        Get
            Return _TextSize
        End Get
        Set(ByVal value As Size)
            _TextSize = value
        End Set
    End Property

    ''' <summary>
    ''' Centres the measured text inside the button, then shifts it 2 px right. Example: a 60x25
    ''' text gives width 100 and the tray height is 35, so X = Left+22 and Y = Top+5.
    ''' </summary>
    Private ReadOnly Property TextArea() As Rectangle
        Get
            Dim TextAreaRectangle As New Rectangle
            With TextAreaRectangle
                .Size = TextSize
                .X = Left + CInt((Width - .Width) / 2) + 2
                .Y = Top + CInt((Height - .Height) / 2)
            End With
            Return TextAreaRectangle
        End Get
    End Property

    ''' <summary>
    ''' Default hover fill, half-transparent gray.
    ''' </summary>
    Private _MouseOverColor As Color = Color.FromArgb(128, 78, 78, 78)
    Public Property MouseOverColor() As Color
        Get
            Return _MouseOverColor
        End Get
        Set(ByVal value As Color)
            _MouseOverColor = value
        End Set
    End Property

    Private _ParentTray As VeltaNoButtonsTray
    Public ReadOnly Property ParentTray() As VeltaNoButtonsTray
        Get
            Return _ParentTray
        End Get
    End Property

    Private _ContourColor As Color = Color.FromArgb(255, 78, 78, 78)
    Private Property ContourColor() As Color
        Get
            Return _ContourColor
        End Get
        Set(ByVal value As Color)
            _ContourColor = value
        End Set
    End Property

    Private _Font As Font = Nothing
    ''' <summary>
    ''' Created lazily as Calibri at the size returned by GetRescaledFontSize(15); the setter can
    ''' replace it.
    ''' </summary>
    Public Property Font() As Font
        Get
            If _Font Is Nothing Then _
                            _Font = New Font("Calibri", ElviNo.VeltaNoCommonControlTools.GetRescaledFontSize(15))
            Return _Font
        End Get
        Set(ByVal value As Font)
            _Font = value
        End Set
    End Property

    ''' <summary>
    ''' Position in the tray's list, where 0 is the rightmost button; it is recomputed on every
    ''' access.
    ''' </summary>
    Public ReadOnly Property Index() As Integer
        Get
            Return ParentTray.Buttons.IndexOf(Me)
        End Get
    End Property

    Private _WebButton As Boolean = False
    ''' <summary>
    ''' Setting this replaces the font with a bold copy for web buttons or a regular one otherwise;
    ''' SetSize must run afterwards so the width matches.
    ''' </summary>
    Public Property WebButton() As Boolean
        Get
            Return _WebButton
        End Get
        Set(ByVal value As Boolean)
            _WebButton = value
            Select Case WebButton
                Case True
                    Font = New Font(Font, FontStyle.Bold)
                Case Else
                    Font = New Font(Font, FontStyle.Regular)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Returns the button itself rather than a Boolean so the tray can store the hit directly as
    ''' the hovered button.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As Point) As VeltaNoButton
        Select Case True
            Case DisplayedArea.Contains(MousePosition)
                Return Me
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Web buttons get a shadow and a green filled rounded shape that turns darker green when
    ''' hovered. Their prompt is drawn twice, first offset by (1,2) in the contour colour and then
    ''' in white, which gives the text a drop shadow. Other buttons get a hover fill only while
    ''' hovered, a 2 px outline and text in the contour colour.
    ''' </summary>
    Public Sub Draw(ByVal MessageBoxGraphics As Graphics)

        MessageBoxGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        Select Case WebButton
            Case True
                DrawShadow(MessageBoxGraphics)
                Using FilledButtonBrush As New SolidBrush(Color.FromArgb(255, 33, 144, 7))
                    Using FilledGraphicspath As GraphicsPath = _
                                VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 5)


                        Select Case ParentTray.MouseOverButton Is Me
                            Case True
                                Using MouseOverBrush As New SolidBrush(Color.FromArgb(255, 19, 101, 0))
                                    MessageBoxGraphics.FillPath(MouseOverBrush, FilledGraphicspath)
                                End Using
                            Case Else
                                MessageBoxGraphics.FillPath(FilledButtonBrush, FilledGraphicspath)
                        End Select

                    End Using
                End Using

                Using Contourbrush As New SolidBrush(ContourColor)
                    Dim NewTextArea As Rectangle = TextArea
                    NewTextArea.X += 1
                    NewTextArea.Y += 2
                    MessageBoxGraphics.DrawString(Prompt, Font, Contourbrush, NewTextArea)
                End Using

                Using WhiteBrush As New SolidBrush(Color.White)
                    MessageBoxGraphics.DrawString(Prompt, Font, WhiteBrush, TextArea)
                End Using

            Case Else
                Using Contourpen As New Pen(ContourColor, 2)
                    Using Graphicspath As GraphicsPath = _
                                VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 5)
                        Select Case ParentTray.MouseOverButton Is Me
                            Case True
                                Using MouseOverBrush As New SolidBrush(MouseOverColor)
                                    MessageBoxGraphics.FillPath(MouseOverBrush, Graphicspath)
                                End Using
                        End Select
                        MessageBoxGraphics.DrawPath(Contourpen, Graphicspath)
                    End Using
                End Using
                Using Brush As New SolidBrush(ContourColor)
                    MessageBoxGraphics.DrawString(Prompt, Font, Brush, TextArea)
                End Using
        End Select

    End Sub

    ''' <summary>
    ''' The shadow shape is offset 1 px right and 2 px down. When hovered, two half-transparent
    ''' fills are stacked, which darkens the shadow.
    ''' </summary>
    Private Sub DrawShadow(ByVal MessageBoxGraphics As Graphics)
        Using Graybrush As New SolidBrush(Color.FromArgb(128, 78, 78, 78))
            Dim ShadowArea As Rectangle = DisplayedArea
            ShadowArea.X += 1
            ShadowArea.Y += 2
            Using Graphicspath As GraphicsPath = _
                            VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(ShadowArea, 5)
                Select Case ParentTray.MouseOverButton Is Me
                    Case True
                        Using MouseOverBrush As New SolidBrush(MouseOverColor)
                            MessageBoxGraphics.FillPath(MouseOverBrush, Graphicspath)
                        End Using
                End Select
                MessageBoxGraphics.FillPath(Graybrush, Graphicspath)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Width is the measured text width plus 40, i.e. 20 px padding on each side; 60 px of text
    ''' gives 100.
    ''' </summary>
    Public Sub SetSize()
        _TextSize = TextRenderer.MeasureText(Prompt, Font)
        Width = _TextSize.Width + 40
    End Sub
End Class

''' <summary>
''' Row of custom-drawn buttons painted onto a parent form, with layout anchored to that form's
''' size.
''' </summary>
Public Class VeltaNoButtonsTray
    Sub New(ByVal ParentForm As Form, ByVal ButtonPromptIDs As List(Of String), _
                ByVal GotIt As Boolean, Optional ByVal UseWebButtons As Boolean = False)
        _ParentMessageBox = ParentForm
        ' Fixed 35 px height used by every button.
        Height = 35
        SetButtons(ButtonPromptIDs, GotIt, UseWebButtons)
    End Sub

    Private _ParentMessageBox As Form
    Public ReadOnly Property ParentMessageBox() As Form
        Get
            Return _ParentMessageBox
        End Get
    End Property

    Private _Buttons As New List(Of VeltaNoButton)
    Public ReadOnly Property Buttons() As List(Of VeltaNoButton)
        Get
            Return _Buttons
        End Get
    End Property

    ''' <summary>
    ''' Right edge sits 50 px inside the form's outer width; buttons are right-aligned against it.
    ''' </summary>
    Public ReadOnly Property Right() As Integer
        Get
            Return ParentMessageBox.Width - 50
        End Get
    End Property

    ''' <summary>
    ''' Top sits 55 px above the bottom of the display rectangle, so with a height of 35 the bottom
    ''' edge is 20 px above it.
    ''' </summary>
    Public ReadOnly Property Top() As Integer
        Get
            Return ParentMessageBox.DisplayRectangle.Height - 55
        End Get
    End Property

    Private _Height As Integer
    Public Property Height() As Integer
        Get
            Return _Height
        End Get
        Set(ByVal value As Integer)
            _Height = value
        End Set
    End Property

    Private _MouseOverButton As VeltaNoButton
    Public Property MouseOverButton() As VeltaNoButton
        Get
            Return _MouseOverButton
        End Get
        Set(ByVal value As VeltaNoButton)
            ' Compared by reference, and the form repaints only on a change, so moves within one
            ' button don't redraw.
            If value IsNot _MouseOverButton Then
                _MouseOverButton = value
                ParentMessageBox.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Nothing list becomes a single "OK". IDs are added in reverse, so the last ID gets index 0
    ''' and sits rightmost, and the on-screen order from left to right matches the list order; for
    ''' example {"Yes","No"} puts No on the right. "Got it!" is appended last, so it is leftmost and
    ''' never web style.
    ''' </summary>
    Private Sub SetButtons(ByVal ButtonPromptIDs As List(Of String), ByVal GotIt As Boolean,
                           ByVal UseWebButtons As Boolean)
        If ButtonPromptIDs Is Nothing Then
            ButtonPromptIDs = New List(Of String)
            ButtonPromptIDs.Add("OK")
        End If

        For ButtonIndex As Integer = ButtonPromptIDs.Count - 1 To 0 Step -1
            Dim ButtonPromptID As String = ButtonPromptIDs(ButtonIndex)
            Buttons.Add(New VeltaNoButton(Me, ButtonPromptID, UseWebButtons))
        Next

        If GotIt Then
            Buttons.Add(New VeltaNoButton(Me, "Got it!", False))
        End If
    End Sub


    Sub Draw(ByVal MessageBoxGraphics As Graphics)

        For Each Button As VeltaNoButton In Buttons
            Button.Draw(MessageBoxGraphics)
        Next
    End Sub

    ''' <summary>
    ''' The first button hit wins; if no button is hit, hover is cleared.
    ''' </summary>
    Sub SetMouseOverButton(ByVal MousePosition As Point)
        For Each Button As VeltaNoButton In Buttons
            Dim TestedButton As VeltaNoButton = Button.HitTest(MousePosition)
            If TestedButton IsNot Nothing Then
                MouseOverButton = TestedButton
                Exit Sub
            End If
        Next
        MouseOverButton = Nothing
    End Sub
End Class
