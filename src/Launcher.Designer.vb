<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Launcher
    Inherits System.Windows.Forms.Form

    'Designer's code for the components pre-initialized with default property assignments
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Launcher
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(510, 149)
        Me.MaximizeBox = False
        Me.Name = "Launcher"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Motorcade Store Launcher"
        Me.ResumeLayout(False)

    End Sub
End Class
