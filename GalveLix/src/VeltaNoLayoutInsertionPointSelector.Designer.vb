Partial Class VeltaNoLayoutInsertionPointSelector
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.SetManuelLabel = New System.Windows.Forms.Label
        Me.PositionSelectorPictureBox = New System.Windows.Forms.PictureBox
        CType(Me.PositionSelectorPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(20, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(333, 66)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select a position to define insertion point."
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(175, 326)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(37, 30)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Or"
        '
        'SetManuelLabel
        '
        Me.SetManuelLabel.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetManuelLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.SetManuelLabel.Location = New System.Drawing.Point(20, 380)
        Me.SetManuelLabel.Name = "Label3"
        Me.SetManuelLabel.Size = New System.Drawing.Size(341, 51)
        Me.SetManuelLabel.TabIndex = 0
        Me.SetManuelLabel.Text = "Click on layout block to define insertion point."
        '
        'PositionSelectorPictureBox
        '
        Me.PositionSelectorPictureBox.Location = New System.Drawing.Point(23, 78)
        Me.PositionSelectorPictureBox.Name = "PositionSelectorPictureBox"
        Me.PositionSelectorPictureBox.Size = New System.Drawing.Size(338, 233)
        Me.PositionSelectorPictureBox.TabIndex = 1
        Me.PositionSelectorPictureBox.TabStop = False
        '
        'VeltaNoLayoutInsertionPointSelector
        '
        Me.ClientSize = New System.Drawing.Size(384, 513)
        Me.Controls.Add(Me.PositionSelectorPictureBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.SetManuelLabel)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "VeltaNoLayoutInsertionPointSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.PositionSelectorPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PositionSelectorPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents SetManuelLabel As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
