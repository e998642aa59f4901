''' <summary>
''' Confirmation dialog for uninstalling that records whether the user cancelled and offers a
''' checkbox to also delete settings and catalogue files. Every close the code triggers goes through
''' CloseWindow, which stores the choice before closing. Escape and Cancel count as cancel, while
''' Enter and the OK button count as confirm. Checking the deletion box asks for a second
''' confirmation and unchecks the box on No.
''' </summary>
Public Class VeltaNoUninstallForm

    ''' <summary>
    ''' Starts True, so closing the form by its title bar, or any other way that bypasses
    ''' CloseWindow, counts as cancel.
    ''' </summary>
    Private _CancelClicked As Boolean = True

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Set form Icon
        Me.Icon = My.Resources.VeltaNoIcon
        ' One Calibri 15 font object is shared by the label, both buttons and the checkbox.
        Me.MainLabel.Font = New Font("Calibri", 15)
        Me.MainLabel.Text = "Are you sure you wish to uninstall VeltaNo Electrical?"
        Me.CancelButton_.Font = Me.MainLabel.Font
        Me.OKButton.Font = Me.MainLabel.Font
        Me.EnvironmentAndSettingsCheckBox.Font = Me.MainLabel.Font
        Me.EnvironmentAndSettingsCheckBox.Text = "Delete settings and catalogue files."

        Me.IconBox.BackgroundImage = My.Resources.VeltaNoLogoIconFilled
        Me.IconBox.BackgroundImageLayout = ImageLayout.Stretch
        Me.IconBox.Size = New Size(80, 80)

        ' Add any initialization after the InitializeComponent() call.
        Me.KeyPreview = True
    End Sub

    Public ReadOnly Property CancelClicked() As Boolean
        Get
            Return _CancelClicked
        End Get
    End Property

    Private Sub CloseWindow(ByVal CancelClicked As Boolean)
        _CancelClicked = CancelClicked
        Me.Close()
    End Sub

    Private Sub ShowEnvironmentDeletionWarning()
        If MessageBox.Show("By checking this option, you will delete all the work that was done with VeltaNo Electrical!" & vbNewLine & vbNewLine & _
                                   "Are you sure you wish to delete VeltaNo's settings and catalogue?", "VeltaNo Electrical uninstall", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
            ' A No answer reverts the box, so the deletion option stays set only after explicit
            ' agreement.
            Me.EnvironmentAndSettingsCheckBox.CheckState = CheckState.Unchecked
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton_.Click
        CloseWindow(True)
    End Sub

    ''' <summary>
    ''' KeyPreview, set in the constructor, lets the form receive Enter and Escape before the
    ''' focused control does.
    ''' </summary>
    Private Sub VeltaNoUninstallForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            Case Keys.Escape
                CloseWindow(True)

            Case Keys.Enter
                CloseWindow(False)

        End Select

    End Sub

    ''' <summary>
    ''' With the mouse, the choice is taken when the left button is pressed, not when it is released.
    ''' </summary>
    Private Sub OKButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OKButton.MouseDown
        If e.Button = MouseButtons.Left Then
            ' Closing on press records confirm straight away, and OKButton_Click records the same
            ' result if it also fires.
            CloseWindow(False)
        End If
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        CloseWindow(False)
    End Sub

    Private Sub EnvironmentAndSettingsCheckBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EnvironmentAndSettingsCheckBox.Click
        ' A CheckBox toggles its state before raising Click, so Checked here means the user has
        ' just ticked the box.
        If Me.EnvironmentAndSettingsCheckBox.CheckState = CheckState.Checked Then
            ShowEnvironmentDeletionWarning()
        End If
    End Sub

    Private Sub VeltaNoUninstallForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
