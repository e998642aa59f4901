' Shows the licence agreement text in a browser control and records whether the user accepted it.
' Callers read CancelClicked once the form has closed, and it is False only when the Agree button
' closed it.
Imports System.Drawing.Drawing2D

Public Class VeltaNoEULAForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Starts True, so closing the form by Decline, the title bar or any other route reports a
    ''' cancellation; only AgreeButton_Click clears it.
    ''' </summary>
    Private _CancelClicked As Boolean = True

    Public Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True
        Me.Icon = My.Resources.VeltaNoIcon
        VeltaNoIconBox.BackgroundImageLayout = ImageLayout.None
        VeltaNoIconBox.BackgroundImage = My.Resources.VeltaNoLogo400x69
        Me.Text = "VeltaNo Electrical End user licence agreement"
        FillEULA()
    End Sub

    Public ReadOnly Property CancelClicked() As Boolean
        Get
            Return _CancelClicked
        End Get
    End Property

    Private Sub FillEULA()
        WebBrowser1.DocumentText = My.Resources.EndUser_License_Agreement
        ' The same resource text is handed to ShowInPlaceOf together with the browser whenever
        ' CanRender reports that the browser cannot show it.
        If Not CanRender(WebBrowser1) Then ShowInPlaceOf(WebBrowser1, My.Resources.EndUser_License_Agreement)
    End Sub

    Private Sub CloseWindow()
        Me.Close()
    End Sub

    Private Sub PrivacyPolicyLinkLabel_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles PrivacyPolicyLinkLabel.LinkClicked
        PrivacyPolicyLinkLabel.LinkVisited = True
        ' Process.Start with an address opens it in the shell's default handler, outside this
        ' form.
        System.Diagnostics.Process.Start("http://vendor.example/Privacy-policy.php")
    End Sub

    Private Sub AgreeButton_Click(sender As System.Object, e As System.EventArgs) Handles AgreeButton.Click
        ' The flag is cleared before closing so that it is already False when the caller reads
        ' CancelClicked after the form closes.
        _CancelClicked = False
        CloseWindow()
    End Sub

    Private Sub DeclineButton_Click(sender As System.Object, e As System.EventArgs) Handles DeclineButton.Click
        CloseWindow()
    End Sub

    Private Sub AgreeButton_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles AgreeButton.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
    End Sub
    Private Sub VeltaNoEULAForm_ResizeEnd(sender As Object, e As System.EventArgs) Handles Me.ResizeEnd

    End Sub
End Class
