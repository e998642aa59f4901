' Builds a 70-pixel input strip docked to the bottom of its parent. It paints an icon and a prompt
' string, shows a text box below the prompt, and draws a one-pixel dark line along its top edge.
' SizeChanged places the text box and stretches it with the panel's width. Enter and Escape in the
' text box call ValidateSelection or CancelSelection on the parent explorer form. This means the
' panel has to sit directly inside a VeltaNoExplorerForm before those keys are used.
Imports System.ComponentModel

Public Class VeltaNoUserInputPanel
    Inherits PictureBox

    Public Sub New()
        Height = 70

        BackColor = Color.FromArgb(255, 240, 240, 240)
        Dock = DockStyle.Bottom

        ' TopPadding and TextBox are created by their declarations, which run before this
        ' constructor body, so they already exist here.
        Controls.Add(TopPadding)
        TopPadding.Height = 1
        TopPadding.BackColor = Color.FromArgb(255, 78, 78, 78)
        TopPadding.Dock = DockStyle.Top

        Controls.Add(TextBox)

        ' The panel's Font is only used to draw the prompt. It needs the session's private font
        ' collection to hold at least one family when the panel is constructed.
        Font = New Font(ElviNo.VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 11, FontStyle.Bold)
        TextBox.Font = New Font("Calibri", 11)
    End Sub

    ''' <summary>
    ''' The icon is looked up under the "Properties" key when the panel is created, not when it is
    ''' first painted.
    ''' </summary>
    Private _Icon As Image = ElviNo.VeltaNoGlobalStuff.Session.SystemIcons("Properties")

    Private Property Icon As Image
        Get
            Return _Icon
        End Get
        Set(ByVal value As Image)
            _Icon = value
        End Set
    End Property

    Private _IconArea As Rectangle
    Private ReadOnly Property IconArea As Rectangle
        Get
            ' The area is built on first use and then kept. It stays fixed at 36 by 34 pixels at
            ' (20,17) whatever the panel's size.
            If _IconArea.IsEmpty Then
                _IconArea = New Rectangle
                _IconArea.X = 20
                _IconArea.Y = 17
                _IconArea.Width = 36
                _IconArea.Height = 34
            End If

            Return _IconArea
        End Get
    End Property

    ''' <summary>
    ''' A child picture box, one pixel high and docked to the top, drawn in dark gray as a separator
    ''' line.
    ''' </summary>
    Public ReadOnly Property TopPadding As New PictureBox

    ''' <summary>
    ''' WithEvents is needed for the GotFocus and KeyDown handlers below to be wired up.
    ''' </summary>
    Private WithEvents _TextBox As New TextBox

    Public ReadOnly Property TextBox As TextBox
        Get
            Return _TextBox
        End Get
    End Property

    ' ==================================================================================================================
    ' Prompt
    '
    '
    ' ==================================================================================================================
    Public Property Prompt As String = "Enter value:"

    ' ==================================================================================================================
    ' FontBrush
    '
    '
    ' ==================================================================================================================
    Private ReadOnly Property FontBrush As New SolidBrush(Color.FromArgb(255, 50, 50, 50))

    ' ==================================================================================================================
    ' ParentVeltaNoExplorer
    '
    '
    ' ==================================================================================================================
    Private ReadOnly Property ParentVeltaNoExplorer As VeltaNoExplorerForm
        Get
            ' This is Nothing unless the panel's direct parent is a VeltaNoExplorerForm. The Enter
            ' and Escape handlers call through it unchecked.
            Return TryCast(Parent, VeltaNoExplorerForm)
        End Get
    End Property

    ' ==================================================================================================================
    '     Methods
    ' ==================================================================================================================
    Private Sub Draw(ByVal UserInputPanelGraphics As Graphics)
        DrawIcon(UserInputPanelGraphics)
        DrawPrompt(UserInputPanelGraphics)
    End Sub

    Private Sub DrawIcon(ByVal UserInputPanelGraphics As Graphics)
        UserInputPanelGraphics.DrawImage(Icon, IconArea)
    End Sub

    Private Sub DrawPrompt(ByVal UserInputPanelGraphics As Graphics)
        ' Drawing at the text box's Left aligns the prompt with the input field. Y is 10, above
        ' the box at 30. Before the first resize, Left is still the text box's default.
        UserInputPanelGraphics.DrawString _
        (Prompt, Font, FontBrush, TextBox.Left, 10)
    End Sub

    ' ==================================================================================================================
    '     Events
    ' ==================================================================================================================
    Private Sub VeltaNoUserInputPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles Me.Paint
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Draw(e.Graphics)
    End Sub

    Private Sub VeltaNoUserInputPanel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.SizeChanged
        ' Location is set first because the width below is computed from Left. For a panel 600
        ' wide, the box becomes 600 - 80 - 30 = 490 wide.
        TextBox.Location = New Point(80, 30)
        TextBox.Width = Width - TextBox.Left - 30
    End Sub

    Private Sub _TextBox_GotFocus(sender As Object, e As EventArgs) Handles _TextBox.GotFocus
        ' Placing the caret at the end with nothing selected means typing appends to any existing
        ' text instead of replacing it.
        TextBox.SelectionStart = TextBox.Text.Length
        TextBox.SelectionLength = 0
    End Sub

    Private Sub _TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _TextBox.KeyDown
        ' Keys other than Enter and Escape are left for the text box to handle normally.
        Select Case e.KeyCode
            Case Keys.Enter
                ParentVeltaNoExplorer.ValidateSelection()
            Case Keys.Escape
                ParentVeltaNoExplorer.CancelSelection()
        End Select
    End Sub
End Class
