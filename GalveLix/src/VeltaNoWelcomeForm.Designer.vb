<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoWelcomeForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.LogoIconPicturebox = New System.Windows.Forms.PictureBox()
    CType(Me.LogoIconPicturebox, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'LogoIconPicturebox
    '
    Me.LogoIconPicturebox.Location = New System.Drawing.Point(14, 25)
    Me.LogoIconPicturebox.Name = "LogoIconPicturebox"
    Me.LogoIconPicturebox.Size = New System.Drawing.Size(41, 39)
    Me.LogoIconPicturebox.TabIndex = 1
    Me.LogoIconPicturebox.TabStop = false
    '
    'VeltaNoWelcomeForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(728, 379)
    Me.Controls.Add(Me.LogoIconPicturebox)
    Me.Name = "VeltaNoWelcomeForm"
    Me.Text = "VeltaNoTutorialViewer"
    CType(Me.LogoIconPicturebox, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(false)

End Sub
    Friend WithEvents LogoIconPicturebox As System.Windows.Forms.PictureBox
End Class
