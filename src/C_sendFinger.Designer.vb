Partial Class C_sendFinger
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'C_sendFinger
        '
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Name = "C_sendFinger"
        Me.ResumeLayout(False)

    End Sub
End Class
