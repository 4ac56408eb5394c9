Partial Class C_DeleteUser
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'C_DeleteUser
        '
        Me.ClientSize = New System.Drawing.Size(384, 261)
        Me.Name = "C_DeleteUser"
        Me.ResumeLayout(False)

    End Sub
End Class
