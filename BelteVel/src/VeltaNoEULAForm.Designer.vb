<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoEULAForm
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
        Me.VeltaNoIconBox = New System.Windows.Forms.PictureBox()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.PrivacyPolicyLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.DeclineButton = New System.Windows.Forms.Button()
        Me.AgreeButton = New System.Windows.Forms.Button()
        Me.InstallForAllUsersCheckBox = New System.Windows.Forms.CheckBox()
        CType(Me.VeltaNoIconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'VeltaNoIconBox
        '
        Me.VeltaNoIconBox.Location = New System.Drawing.Point(20, 15)
        Me.VeltaNoIconBox.Margin = New System.Windows.Forms.Padding(4)
        Me.VeltaNoIconBox.Name = "VeltaNoIconBox"
        Me.VeltaNoIconBox.Size = New System.Drawing.Size(595, 84)
        Me.VeltaNoIconBox.TabIndex = 1
        Me.VeltaNoIconBox.TabStop = False
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(20, 106)
        Me.WebBrowser1.Margin = New System.Windows.Forms.Padding(4)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(27, 25)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(595, 362)
        Me.WebBrowser1.TabIndex = 6
        '
        'PrivacyPolicyLinkLabel
        '
        Me.PrivacyPolicyLinkLabel.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.PrivacyPolicyLinkLabel.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PrivacyPolicyLinkLabel.Location = New System.Drawing.Point(468, 475)
        Me.PrivacyPolicyLinkLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.PrivacyPolicyLinkLabel.Name = "PrivacyPolicyLinkLabel"
        Me.PrivacyPolicyLinkLabel.Size = New System.Drawing.Size(147, 21)
        Me.PrivacyPolicyLinkLabel.TabIndex = 9
        Me.PrivacyPolicyLinkLabel.TabStop = True
        Me.PrivacyPolicyLinkLabel.Text = "Privacy Policy"
        Me.PrivacyPolicyLinkLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DeclineButton
        '
        Me.DeclineButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.DeclineButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeclineButton.Font = New System.Drawing.Font("Calibri", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DeclineButton.Location = New System.Drawing.Point(484, 521)
        Me.DeclineButton.Margin = New System.Windows.Forms.Padding(4)
        Me.DeclineButton.Name = "DeclineButton"
        Me.DeclineButton.Size = New System.Drawing.Size(131, 41)
        Me.DeclineButton.TabIndex = 8
        Me.DeclineButton.Text = "Decline"
        Me.DeclineButton.UseVisualStyleBackColor = True
        '
        'AgreeButton
        '
        Me.AgreeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AgreeButton.Font = New System.Drawing.Font("Calibri", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AgreeButton.Location = New System.Drawing.Point(347, 521)
        Me.AgreeButton.Margin = New System.Windows.Forms.Padding(4)
        Me.AgreeButton.Name = "AgreeButton"
        Me.AgreeButton.Size = New System.Drawing.Size(131, 41)
        Me.AgreeButton.TabIndex = 7
        Me.AgreeButton.Text = "Agree"
        Me.AgreeButton.UseVisualStyleBackColor = True
        '
        'InstallForAllUsersCheckBox
        '
        Me.InstallForAllUsersCheckBox.AutoSize = True
        Me.InstallForAllUsersCheckBox.Font = New System.Drawing.Font("Calibri", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InstallForAllUsersCheckBox.Location = New System.Drawing.Point(20, 527)
        Me.InstallForAllUsersCheckBox.Name = "InstallForAllUsersCheckBox"
        Me.InstallForAllUsersCheckBox.Size = New System.Drawing.Size(212, 33)
        Me.InstallForAllUsersCheckBox.TabIndex = 10
        Me.InstallForAllUsersCheckBox.Text = "Install for all users"
        Me.InstallForAllUsersCheckBox.UseVisualStyleBackColor = True
        Me.InstallForAllUsersCheckBox.Visible = False
        '
        'VeltaNoEULAForm
        '
        Me.AcceptButton = Me.AgreeButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.DeclineButton
        Me.ClientSize = New System.Drawing.Size(631, 609)
        Me.ControlBox = False
        Me.Controls.Add(Me.InstallForAllUsersCheckBox)
        Me.Controls.Add(Me.PrivacyPolicyLinkLabel)
        Me.Controls.Add(Me.DeclineButton)
        Me.Controls.Add(Me.AgreeButton)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.VeltaNoIconBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "VeltaNoEULAForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VeltaNoEULAForm"
        CType(Me.VeltaNoIconBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents VeltaNoIconBox As System.Windows.Forms.PictureBox
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents PrivacyPolicyLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents DeclineButton As System.Windows.Forms.Button
    Friend WithEvents AgreeButton As System.Windows.Forms.Button
    Friend WithEvents InstallForAllUsersCheckBox As System.Windows.Forms.CheckBox
End Class
