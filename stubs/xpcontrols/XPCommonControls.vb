' Stand-in for the mdobler.XPCommonControls library (XPGradientPanel, XPTextBox), written from the callers in frmConfigBosch.Designer.vb.
Imports System.Drawing.Drawing2D

Namespace Global.mdobler.XPCommonControls

    ''' <summary>A Panel whose background is a linear gradient from StartColor to EndColor.</summary>
    Public Class XPGradientPanel
        Inherits Panel

        Private _startColor As Color = Color.White
        Private _endColor As Color = Color.White
        Private _gradient As LinearGradientMode = LinearGradientMode.Vertical

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw Or
                     ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.UserPaint, True)
        End Sub

        Public Property StartColor As Color
            Get
                Return _startColor
            End Get
            Set(value As Color)
                _startColor = value
                Invalidate()
            End Set
        End Property

        Public Property EndColor As Color
            Get
                Return _endColor
            End Get
            Set(value As Color)
                _endColor = value
                Invalidate()
            End Set
        End Property

        Public Property Gradient As LinearGradientMode
            Get
                Return _gradient
            End Get
            Set(value As LinearGradientMode)
                _gradient = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
            Dim r As Rectangle = ClientRectangle
            If r.Width <= 0 OrElse r.Height <= 0 Then
                MyBase.OnPaintBackground(e)
                Return
            End If
            Using b As New LinearGradientBrush(r, _startColor, _endColor, _gradient)
                e.Graphics.FillRectangle(b, r)
            End Using
        End Sub
    End Class

    ''' <summary>A TextBox; PasswortChar (the library's spelling) masks the text like PasswordChar.</summary>
    Public Class XPTextBox
        Inherits TextBox

        Public Property PasswortChar As Char
            Get
                Return PasswordChar
            End Get
            Set(value As Char)
                PasswordChar = value
            End Set
        End Property
    End Class

End Namespace
