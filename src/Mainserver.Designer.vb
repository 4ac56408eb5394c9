<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Mainserver
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lstText = New System.Windows.Forms.ListBox()
        Me.lstError = New System.Windows.Forms.ListBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.btnConfig = New System.Windows.Forms.Button()
        Me.Ehome_loadcommand = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'lstText
        '
        Me.lstText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstText.HorizontalScrollbar = True
        Me.lstText.Location = New System.Drawing.Point(12, 12)
        Me.lstText.Name = "lstText"
        Me.lstText.Size = New System.Drawing.Size(760, 290)
        '
        'lstError
        '
        Me.lstError.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstError.HorizontalScrollbar = True
        Me.lstError.Location = New System.Drawing.Point(12, 310)
        Me.lstError.Name = "lstError"
        Me.lstError.Size = New System.Drawing.Size(760, 186)
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 506)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(660, 23)
        '
        'btnConfig
        '
        Me.btnConfig.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnConfig.Location = New System.Drawing.Point(682, 506)
        Me.btnConfig.Name = "btnConfig"
        Me.btnConfig.Size = New System.Drawing.Size(90, 23)
        Me.btnConfig.Text = "Config"
        '
        'Ehome_loadcommand
        '
        Me.Ehome_loadcommand.Interval = 5000
        '
        'Mainserver
        '
        Me.ClientSize = New System.Drawing.Size(784, 541)
        Me.Controls.Add(Me.lstText)
        Me.Controls.Add(Me.lstError)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.btnConfig)
        Me.Name = "Mainserver"
        Me.Text = "SellaVex Server"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lstText As System.Windows.Forms.ListBox
    Friend WithEvents lstError As System.Windows.Forms.ListBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnConfig As System.Windows.Forms.Button
    Friend WithEvents Ehome_loadcommand As System.Windows.Forms.Timer
End Class
