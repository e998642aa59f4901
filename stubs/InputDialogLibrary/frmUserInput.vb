' Stand-in for InputDialogLibrary.frmUserInput (an outside library): a small dialog that asks one
' question (lblQuestion) and takes a line of text (txtStringInput). OK gives DialogResult.OK and the
' text in TextValue; Cancel gives DialogResult.Cancel. An empty answer is refused (OK stays
' disabled) unless AllowEmptyString is set.
Public Class frmUserInput
    Inherits Form

    Public WithEvents lblQuestion As New Label
    Public WithEvents txtStringInput As New TextBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(384, 110)

        lblQuestion.AutoSize = True
        lblQuestion.MaximumSize = New Size(360, 0)
        lblQuestion.Location = New Point(12, 12)
        txtStringInput.Width = 360
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblQuestion, txtStringInput, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private _AllowEmptyString As Boolean
    ''' <summary>
    ''' When False (the default), OK is refused while the answer is empty or only spaces.
    ''' </summary>
    Public Property AllowEmptyString As Boolean
        Get
            Return _AllowEmptyString
        End Get
        Set(value As Boolean)
            _AllowEmptyString = value
            UpdateOK()
        End Set
    End Property

    ''' <summary>
    ''' The answer typed in the text box.
    ''' </summary>
    Public ReadOnly Property TextValue As String
        Get
            Return txtStringInput.Text
        End Get
    End Property

    Private Sub UpdateOK()
        btnOK.Enabled = _AllowEmptyString OrElse txtStringInput.Text.Trim <> ""
    End Sub

    Private Sub txtStringInput_TextChanged(sender As Object, e As EventArgs) Handles txtStringInput.TextChanged
        UpdateOK()
    End Sub

    ''' <summary>
    ''' Lays the text box and the buttons out below the question, which may take several lines.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        txtStringInput.Location = New Point(12, lblQuestion.Bottom + 10)
        btnCancel.Location = New Point(ClientSize.Width - btnCancel.Width - 12, txtStringInput.Bottom + 12)
        btnOK.Location = New Point(btnCancel.Left - btnOK.Width - 8, btnCancel.Top)
        ClientSize = New Size(ClientSize.Width, btnCancel.Bottom + 12)
        UpdateOK()
        txtStringInput.SelectAll()
        MyBase.OnLoad(e)
    End Sub

End Class
