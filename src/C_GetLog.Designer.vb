<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class C_GetLog
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'C_GetLog
        '
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Name = "C_GetLog"
        Me.ResumeLayout(False)

    End Sub

End Class
