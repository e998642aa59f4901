<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoToolTipViewer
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
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.IdeaIconPicturebox = New System.Windows.Forms.PictureBox()
        Me.BodyLabel = New System.Windows.Forms.Label()
        Me.ThumbnailPictureBox = New System.Windows.Forms.PictureBox()
        Me.PlayIconPictureBox = New System.Windows.Forms.PictureBox()
        CType(Me.IdeaIconPicturebox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ThumbnailPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PlayIconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'HeaderLabel
        '
        Me.HeaderLabel.Font = New System.Drawing.Font("Calibri", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.ForeColor = System.Drawing.Color.Black
        Me.HeaderLabel.Location = New System.Drawing.Point(32, 30)
        Me.HeaderLabel.Name = "HeaderLabel"
        Me.HeaderLabel.Size = New System.Drawing.Size(461, 48)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = "Header label"
        '
        'IdeaIconPicturebox
        '
        Me.IdeaIconPicturebox.Location = New System.Drawing.Point(590, 34)
        Me.IdeaIconPicturebox.Name = "IdeaIconPicturebox"
        Me.IdeaIconPicturebox.Size = New System.Drawing.Size(41, 39)
        Me.IdeaIconPicturebox.TabIndex = 1
        Me.IdeaIconPicturebox.TabStop = False
        '
        'BodyLabel
        '
        Me.BodyLabel.AutoSize = True
        Me.BodyLabel.Location = New System.Drawing.Point(36, 104)
        Me.BodyLabel.Name = "BodyLabel"
        Me.BodyLabel.Size = New System.Drawing.Size(57, 13)
        Me.BodyLabel.TabIndex = 2
        Me.BodyLabel.Text = "BodyLabel"
        '
        'ThumbnailPictureBox
        '
        Me.ThumbnailPictureBox.Location = New System.Drawing.Point(336, 118)
        Me.ThumbnailPictureBox.Name = "ThumbnailPictureBox"
        Me.ThumbnailPictureBox.Size = New System.Drawing.Size(319, 183)
        Me.ThumbnailPictureBox.TabIndex = 3
        Me.ThumbnailPictureBox.TabStop = False
        '
        'PlayIconPictureBox
        '
        Me.PlayIconPictureBox.Location = New System.Drawing.Point(449, 190)
        Me.PlayIconPictureBox.Name = "PlayIconPictureBox"
        Me.PlayIconPictureBox.Size = New System.Drawing.Size(43, 34)
        Me.PlayIconPictureBox.TabIndex = 4
        Me.PlayIconPictureBox.TabStop = False
        '
        'VeltaNoToolTipViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(728, 379)
        Me.Controls.Add(Me.PlayIconPictureBox)
        Me.Controls.Add(Me.ThumbnailPictureBox)
        Me.Controls.Add(Me.BodyLabel)
        Me.Controls.Add(Me.IdeaIconPicturebox)
        Me.Controls.Add(Me.HeaderLabel)
        Me.Name = "VeltaNoToolTipViewer"
        Me.Text = "VeltaNoTutorialViewer"
        CType(Me.IdeaIconPicturebox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ThumbnailPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PlayIconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents IdeaIconPicturebox As System.Windows.Forms.PictureBox
    Friend WithEvents BodyLabel As System.Windows.Forms.Label
    Friend WithEvents ThumbnailPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents PlayIconPictureBox As System.Windows.Forms.PictureBox

End Class
