<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoUninstallForm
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
        Me.MainLabel = New System.Windows.Forms.Label()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton_ = New System.Windows.Forms.Button()
        Me.IconBox = New System.Windows.Forms.PictureBox()
        Me.EnvironmentAndSettingsCheckBox = New System.Windows.Forms.CheckBox()
        CType(Me.IconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainLabel
        '
        Me.MainLabel.AutoSize = True
        Me.MainLabel.Location = New System.Drawing.Point(111, 33)
        Me.MainLabel.MaximumSize = New System.Drawing.Size(350, 0)
        Me.MainLabel.Name = "MainLabel"
        Me.MainLabel.Size = New System.Drawing.Size(77, 13)
        Me.MainLabel.TabIndex = 0
        Me.MainLabel.Text = "MainLabelText"
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(301, 162)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(106, 34)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelButton_
        '
        Me.CancelButton_.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton_.Location = New System.Drawing.Point(413, 162)
        Me.CancelButton_.Name = "CancelButton_"
        Me.CancelButton_.Size = New System.Drawing.Size(106, 34)
        Me.CancelButton_.TabIndex = 1
        Me.CancelButton_.Text = "Cancel"
        Me.CancelButton_.UseVisualStyleBackColor = True
        '
        'IconBox
        '
        Me.IconBox.Location = New System.Drawing.Point(14, 20)
        Me.IconBox.Name = "IconBox"
        Me.IconBox.Size = New System.Drawing.Size(68, 65)
        Me.IconBox.TabIndex = 2
        Me.IconBox.TabStop = False
        '
        'EnvironmentAndSettingsCheckBox
        '
        Me.EnvironmentAndSettingsCheckBox.AutoSize = True
        Me.EnvironmentAndSettingsCheckBox.Location = New System.Drawing.Point(114, 116)
        Me.EnvironmentAndSettingsCheckBox.Name = "EnvironmentAndSettingsCheckBox"
        Me.EnvironmentAndSettingsCheckBox.Size = New System.Drawing.Size(81, 17)
        Me.EnvironmentAndSettingsCheckBox.TabIndex = 3
        Me.EnvironmentAndSettingsCheckBox.Text = "CheckBox1"
        Me.EnvironmentAndSettingsCheckBox.UseVisualStyleBackColor = True
        '
        'VeltaNoUninstallForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(534, 211)
        Me.ControlBox = False
        Me.Controls.Add(Me.EnvironmentAndSettingsCheckBox)
        Me.Controls.Add(Me.IconBox)
        Me.Controls.Add(Me.CancelButton_)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.MainLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximumSize = New System.Drawing.Size(550, 250)
        Me.Name = "VeltaNoUninstallForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VeltaNoUninstallForm"
        CType(Me.IconBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MainLabel As System.Windows.Forms.Label
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton_ As System.Windows.Forms.Button
    Friend WithEvents IconBox As System.Windows.Forms.PictureBox
    Friend WithEvents EnvironmentAndSettingsCheckBox As System.Windows.Forms.CheckBox
End Class
