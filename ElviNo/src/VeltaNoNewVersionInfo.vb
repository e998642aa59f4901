''' <summary>
''' Shows a prompt comparing the installed and the available version, and records which of three
''' buttons the user pressed. The constructor fills the labels and sets the window options. Each
''' button handler stores its choice in _UserResponse and closes the form, and the caller reads
''' UserResponse once the form is closed. A link label opens the change-log page in the default
''' browser.
''' </summary>
Public Class VeltaNoNewVersionInfo

    Public Enum UserResponses
        Yes
        No
        NextTime
    End Enum

    ''' <summary>
    ''' Starts as NextTime, so closing the form any way other than the Yes or No button reports
    ''' NextTime.
    ''' </summary>
    Private _UserResponse As UserResponses = UserResponses.NextTime

    Public Sub New(YourVersion As String, AvailableVersion As String)
        InitializeComponent()
        Icon = My.Resources.VeltaNoIcon1
        StartPosition = FormStartPosition.CenterScreen
        Text = "VeltaNo Electrical"
        ' Removes the title-bar buttons, which leaves the three buttons as the visible way to
        ' close the form.
        ControlBox = False
        LogoPictureBox.BackgroundImageLayout = ImageLayout.Stretch
        LogoPictureBox.BackgroundImage = My.Resources.VeltaNoLogoIconFilled
        AvailableVersionLabel.Text = AvailableVersion
        YourVersionLabel.Text = YourVersion
        MessageLabel.Text = "A new version is available from our server.  Do you wish to download it?"
        ' Keeps the window above others while it opens; the Shown handler clears this again.
        TopMost = True
    End Sub

    Public ReadOnly Property UserResponse As UserResponses
        Get
            Return _UserResponse
        End Get
    End Property

    Private Sub YesButton_Click(sender As Object, e As EventArgs) Handles YesButton.Click
        _UserResponse = UserResponses.Yes
        Close()
    End Sub

    Private Sub NoButton_Click(sender As Object, e As EventArgs) Handles NoButton.Click
        _UserResponse = UserResponses.No
        Close()
    End Sub

    Private Sub NextTimeButton_Click(sender As Object, e As EventArgs) Handles NextTimeButton.Click
        _UserResponse = UserResponses.NextTime
        Close()
    End Sub

    Private Sub ChangeLogLinkLabel_Click(sender As Object, e As EventArgs) Handles ChangeLogLinkLabel.Click
        ' An exception from launching the browser is shown to the user instead of escaping the
        ' click handler.
        Try
            Process.Start("https://support.example/forums/version-change-logs")
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage($"There was an issue starting your default browser to reach the version change logs page.{vbNewLine & vbNewLine}Error detail: {ex.Message}", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub VeltaNoNewVersionInfo_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Once the form is visible it stops being pinned above other windows.
        TopMost = False
    End Sub

End Class
