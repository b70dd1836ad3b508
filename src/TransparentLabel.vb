Public Class TransparentLabel
    Inherits Label

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.UserPaint Or
                    ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.SupportsTransparentBackColor, True)

        Me.BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Using b As SolidBrush = New SolidBrush(Me.ForeColor)
            ' Text is always drawn at the top-left corner, whatever the alignment or padding.
            e.Graphics.DrawString(Text, Font, b, 0, 0)
        End Using
    End Sub

    ''' <summary>
    ''' The transparent back colour paints the parent's background, which lets the parent show
    ''' through and wipes the text painted before.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        MyBase.OnPaintBackground(pevent)
    End Sub

End Class
