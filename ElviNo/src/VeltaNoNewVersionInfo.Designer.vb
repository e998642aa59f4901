<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoNewVersionInfo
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
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.YourVersionLabel = New System.Windows.Forms.Label()
        Me.AvailableVersionLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.NextTimeButton = New System.Windows.Forms.Button()
        Me.NoButton = New System.Windows.Forms.Button()
        Me.YesButton = New System.Windows.Forms.Button()
        Me.ChangeLogLinkLabel = New System.Windows.Forms.Label()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.Location = New System.Drawing.Point(16, 30)
        Me.LogoPictureBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.LogoPictureBox.Name = "LogoPictureBox"
        Me.LogoPictureBox.Size = New System.Drawing.Size(240, 222)
        Me.LogoPictureBox.TabIndex = 0
        Me.LogoPictureBox.TabStop = False
        '
        'MessageLabel
        '
        Me.MessageLabel.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MessageLabel.Location = New System.Drawing.Point(273, 25)
        Me.MessageLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(400, 96)
        Me.MessageLabel.TabIndex = 1
        Me.MessageLabel.Text = "MessageLabel"
        '
        'YourVersionLabel
        '
        Me.YourVersionLabel.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.YourVersionLabel.Location = New System.Drawing.Point(480, 151)
        Me.YourVersionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.YourVersionLabel.Name = "YourVersionLabel"
        Me.YourVersionLabel.Size = New System.Drawing.Size(141, 31)
        Me.YourVersionLabel.TabIndex = 1
        Me.YourVersionLabel.Text = "MessageLabel"
        '
        'AvailableVersionLabel
        '
        Me.AvailableVersionLabel.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AvailableVersionLabel.Location = New System.Drawing.Point(480, 182)
        Me.AvailableVersionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.AvailableVersionLabel.Name = "AvailableVersionLabel"
        Me.AvailableVersionLabel.Size = New System.Drawing.Size(141, 31)
        Me.AvailableVersionLabel.TabIndex = 1
        Me.AvailableVersionLabel.Text = "MessageLabel"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(275, 151)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(141, 31)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Your version:"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(275, 182)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(180, 31)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Available version:"
        '
        'NextTimeButton
        '
        Me.NextTimeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.NextTimeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NextTimeButton.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NextTimeButton.Location = New System.Drawing.Point(460, 297)
        Me.NextTimeButton.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.NextTimeButton.Name = "NextTimeButton"
        Me.NextTimeButton.Size = New System.Drawing.Size(212, 39)
        Me.NextTimeButton.TabIndex = 2
        Me.NextTimeButton.Text = "Not this time..."
        Me.NextTimeButton.UseVisualStyleBackColor = True
        '
        'NoButton
        '
        Me.NoButton.DialogResult = System.Windows.Forms.DialogResult.No
        Me.NoButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NoButton.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NoButton.Location = New System.Drawing.Point(303, 297)
        Me.NoButton.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.NoButton.Name = "NoButton"
        Me.NoButton.Size = New System.Drawing.Size(149, 39)
        Me.NoButton.TabIndex = 2
        Me.NoButton.Text = "No"
        Me.NoButton.UseVisualStyleBackColor = True
        '
        'YesButton
        '
        Me.YesButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.YesButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.YesButton.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.YesButton.Location = New System.Drawing.Point(145, 297)
        Me.YesButton.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.YesButton.Name = "YesButton"
        Me.YesButton.Size = New System.Drawing.Size(149, 39)
        Me.YesButton.TabIndex = 2
        Me.YesButton.Text = "Yes"
        Me.YesButton.UseVisualStyleBackColor = True
        '
        'ChangeLogLinkLabel
        '
        Me.ChangeLogLinkLabel.AutoSize = True
        Me.ChangeLogLinkLabel.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChangeLogLinkLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ChangeLogLinkLabel.Location = New System.Drawing.Point(280, 227)
        Me.ChangeLogLinkLabel.Name = "ChangeLogLinkLabel"
        Me.ChangeLogLinkLabel.Size = New System.Drawing.Size(228, 24)
        Me.ChangeLogLinkLabel.TabIndex = 3
        Me.ChangeLogLinkLabel.Text = "Reach version change logs"
        '
        'VeltaNoNewVersionInfo
        '
        Me.AcceptButton = Me.YesButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.NextTimeButton
        Me.ClientSize = New System.Drawing.Size(689, 352)
        Me.Controls.Add(Me.ChangeLogLinkLabel)
        Me.Controls.Add(Me.YesButton)
        Me.Controls.Add(Me.NoButton)
        Me.Controls.Add(Me.NextTimeButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.AvailableVersionLabel)
        Me.Controls.Add(Me.YourVersionLabel)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.LogoPictureBox)
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "VeltaNoNewVersionInfo"
        Me.Text = "VeltaNoNewVersionInfo"
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LogoPictureBox As PictureBox
    Friend WithEvents MessageLabel As Label
    Friend WithEvents YourVersionLabel As Label
    Friend WithEvents AvailableVersionLabel As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents NextTimeButton As Button
    Friend WithEvents NoButton As Button
    Friend WithEvents YesButton As Button
    Friend WithEvents ChangeLogLinkLabel As Label
End Class
