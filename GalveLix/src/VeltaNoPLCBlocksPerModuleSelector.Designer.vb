<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoPLCBlocksPerModuleSelector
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
        Me.Label1 = New System.Windows.Forms.Label
        Me.OneBlockSelection = New System.Windows.Forms.RadioButton
        Me.TwoBlocksSelection = New System.Windows.Forms.RadioButton
        Me.FourBlocksSelection = New System.Windows.Forms.RadioButton
        Me.OneBlockPictureBox = New System.Windows.Forms.PictureBox
        Me.TwoBlocksPictureBox = New System.Windows.Forms.PictureBox
        Me.FourBlocksPictureBox = New System.Windows.Forms.PictureBox
        Me._CancelButton = New System.Windows.Forms.Button
        Me.OKButton = New System.Windows.Forms.Button
        CType(Me.OneBlockPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TwoBlocksPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FourBlocksPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(30, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(525, 69)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Please specify the number of blocks required for this module:"
        '
        'OneBlockSelection
        '
        Me.OneBlockSelection.AutoSize = True
        Me.OneBlockSelection.Checked = True
        Me.OneBlockSelection.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OneBlockSelection.Location = New System.Drawing.Point(36, 155)
        Me.OneBlockSelection.Name = "OneBlockSelection"
        Me.OneBlockSelection.Size = New System.Drawing.Size(82, 29)
        Me.OneBlockSelection.TabIndex = 1
        Me.OneBlockSelection.TabStop = True
        Me.OneBlockSelection.Text = "One :"
        Me.OneBlockSelection.UseVisualStyleBackColor = True
        '
        'TwoBlocksSelection
        '
        Me.TwoBlocksSelection.AutoSize = True
        Me.TwoBlocksSelection.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TwoBlocksSelection.Location = New System.Drawing.Point(36, 314)
        Me.TwoBlocksSelection.Name = "TwoBlocksSelection"
        Me.TwoBlocksSelection.Size = New System.Drawing.Size(76, 29)
        Me.TwoBlocksSelection.TabIndex = 1
        Me.TwoBlocksSelection.Text = "Two:"
        Me.TwoBlocksSelection.UseVisualStyleBackColor = True
        '
        'FourBlocksSelection
        '
        Me.FourBlocksSelection.AutoSize = True
        Me.FourBlocksSelection.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FourBlocksSelection.Location = New System.Drawing.Point(36, 447)
        Me.FourBlocksSelection.Name = "FourBlocksSelection"
        Me.FourBlocksSelection.Size = New System.Drawing.Size(79, 29)
        Me.FourBlocksSelection.TabIndex = 1
        Me.FourBlocksSelection.Text = "Four:"
        Me.FourBlocksSelection.UseVisualStyleBackColor = True
        '
        'OneBlockPictureBox
        '
        Me.OneBlockPictureBox.BackColor = System.Drawing.Color.White
        Me.OneBlockPictureBox.BackgroundImage = My.Resources.Resources.OneBlockPerModule
        Me.OneBlockPictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.OneBlockPictureBox.Location = New System.Drawing.Point(167, 107)
        Me.OneBlockPictureBox.Name = "OneBlockPictureBox"
        Me.OneBlockPictureBox.Size = New System.Drawing.Size(100, 124)
        Me.OneBlockPictureBox.TabIndex = 2
        Me.OneBlockPictureBox.TabStop = False
        '
        'TwoBlocksPictureBox
        '
        Me.TwoBlocksPictureBox.BackColor = System.Drawing.Color.White
        Me.TwoBlocksPictureBox.BackgroundImage = My.Resources.Resources.TwoBlocksPerModule
        Me.TwoBlocksPictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TwoBlocksPictureBox.Location = New System.Drawing.Point(167, 256)
        Me.TwoBlocksPictureBox.Name = "TwoBlocksPictureBox"
        Me.TwoBlocksPictureBox.Size = New System.Drawing.Size(190, 124)
        Me.TwoBlocksPictureBox.TabIndex = 3
        Me.TwoBlocksPictureBox.TabStop = False
        '
        'FourBlocksPictureBox
        '
        Me.FourBlocksPictureBox.BackColor = System.Drawing.Color.White
        Me.FourBlocksPictureBox.BackgroundImage = My.Resources.Resources.FourBlocksPerModule
        Me.FourBlocksPictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.FourBlocksPictureBox.Location = New System.Drawing.Point(167, 400)
        Me.FourBlocksPictureBox.Name = "FourBlocksPictureBox"
        Me.FourBlocksPictureBox.Size = New System.Drawing.Size(387, 124)
        Me.FourBlocksPictureBox.TabIndex = 4
        Me.FourBlocksPictureBox.TabStop = False
        '
        '_CancelButton
        '
        Me._CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._CancelButton.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._CancelButton.Location = New System.Drawing.Point(326, 575)
        Me._CancelButton.Name = "_CancelButton"
        Me._CancelButton.Size = New System.Drawing.Size(108, 36)
        Me._CancelButton.TabIndex = 5
        Me._CancelButton.Text = "Cancel"
        Me._CancelButton.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OKButton.Location = New System.Drawing.Point(440, 575)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(115, 36)
        Me.OKButton.TabIndex = 6
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'VeltaNoPLCBlocksPerModuleSelector
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me._CancelButton
        Me.ClientSize = New System.Drawing.Size(573, 629)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me._CancelButton)
        Me.Controls.Add(Me.FourBlocksPictureBox)
        Me.Controls.Add(Me.TwoBlocksPictureBox)
        Me.Controls.Add(Me.OneBlockPictureBox)
        Me.Controls.Add(Me.FourBlocksSelection)
        Me.Controls.Add(Me.TwoBlocksSelection)
        Me.Controls.Add(Me.OneBlockSelection)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "VeltaNoPLCBlocksPerModuleSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "VeltaNoPLCBlocksPerModuleSelector"
        CType(Me.OneBlockPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TwoBlocksPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FourBlocksPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OneBlockSelection As System.Windows.Forms.RadioButton
    Friend WithEvents TwoBlocksSelection As System.Windows.Forms.RadioButton
    Friend WithEvents FourBlocksSelection As System.Windows.Forms.RadioButton
    Friend WithEvents OneBlockPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents TwoBlocksPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents FourBlocksPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _CancelButton As System.Windows.Forms.Button
    Friend WithEvents OKButton As System.Windows.Forms.Button
End Class
