<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoQuickSetupForm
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
        Me.IdeaIconPicturebox = New System.Windows.Forms.PictureBox()
        CType(Me.IdeaIconPicturebox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'IdeaIconPicturebox
        '
        Me.IdeaIconPicturebox.Location = New System.Drawing.Point(706, 37)
        Me.IdeaIconPicturebox.Name = "IdeaIconPicturebox"
        Me.IdeaIconPicturebox.Size = New System.Drawing.Size(41, 39)
        Me.IdeaIconPicturebox.TabIndex = 2
        Me.IdeaIconPicturebox.TabStop = False
        '
        'VeltaNoQuickSetupForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(824, 455)
        Me.Controls.Add(Me.IdeaIconPicturebox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "VeltaNoQuickSetupForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "QuickSetupForm"
        CType(Me.IdeaIconPicturebox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents IdeaIconPicturebox As System.Windows.Forms.PictureBox
End Class
