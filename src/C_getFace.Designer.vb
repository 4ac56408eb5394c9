Partial Class C_getFace
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'C_getFace
        '
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Name = "C_getFace"
        Me.ResumeLayout(False)

    End Sub
End Class
