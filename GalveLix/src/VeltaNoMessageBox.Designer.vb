<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VeltaNoMessageBox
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
        Me.TextDisplay = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'TextDisplay
        '
        Me.TextDisplay.Location = New System.Drawing.Point(121, 3)
        Me.TextDisplay.MinimumSize = New System.Drawing.Size(20, 20)
        Me.TextDisplay.Name = "TextDisplay"
        Me.TextDisplay.ScrollBarsEnabled = False
        Me.TextDisplay.Size = New System.Drawing.Size(150, 116)
        Me.TextDisplay.TabIndex = 0
        '
        'VeltaNoMessageBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(498, 261)
        Me.ControlBox = False
        Me.Controls.Add(Me.TextDisplay)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MinimumSize = New System.Drawing.Size(500, 200)
        Me.Name = "VeltaNoMessageBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VeltaNoMessageBox"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TextDisplay As System.Windows.Forms.WebBrowser
End Class
